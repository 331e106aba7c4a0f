using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.Bundle.Extensions;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using WixInstallBA;

using f = WixInstallBA.WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    internal class DetectPhaseExtensions
    {
        /// <summary>
        /// OnDetectRelatedBundle, called in the event that the Engine detects this bundle as a related bundle.
        /// </summary>
        /// <param name="sender">Sender of event.</param>
        /// <param name="e">Event arguments.</param>
        public static void OnDetectRelatedBundle(Object sender, DetectRelatedBundleEventArgs e)
        {
            f.SetupModel.Engine.Log(LogLevel.Verbose, "---DetectedRelatedBundle: fired!");
            switch (e.Operation)
            {
                //related, more recent bundle detected (aka Downgrade)
                case (RelatedOperation.Downgrade):
                    f.SetupModel.Engine.Log(LogLevel.Verbose, " --" + "OnDetectRelatedBundle (Downgrade)!");
                    break;
                //equivalent old bundle detected
                case (RelatedOperation.Repair):
                    f.SetupModel.Engine.Log(LogLevel.Verbose, " --" + "OnDetectRelatedBundle (Repair)!");
                    break;
                //related, bundle detected (aka Remove)
                case (RelatedOperation.Remove):
                    f.SetupModel.Engine.Log(LogLevel.Verbose, " --" + "OnDetectRelatedBundle (Remove)!");
                    break;

                default:
                    f.SetupModel.Engine.Log(LogLevel.Verbose, " --" + "OnDetectRelatedBundle (Default=Install)!");
                    break;
            }

            // Detects the product version of this bundle by reading the internal version variable.
            Version version = f.SetupModel.Engine.VersionVariables["WixBundleVersion"];

            // If this version is different than the detected version then the installer was upgraded; therefore
            // enable uninstall.
            if (e.Version != version)
            {
                f.SetupModel.Engine.Log(
                    LogLevel.Verbose,
                    string.Format("---DetectedRelatedBundle: Detected different version ({0}) than this installer ({1}) is installed on this computer", e.Version, version)
                );
                f.SetupModel.SetStringVariable("OldPWDIServerFound", e.Version.ToString());
            }
        }

        /// <summary>
        /// OnDetectRelatedMsiPackage is called for each patch where a compatible Product is installed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public static void DetectRelatedMsiPackage(Object sender, DetectRelatedMsiPackageEventArgs e)
        {
            FeatureViewModel relatedPackageModel;
            if (!f.SetupViewModel.FeatureIdToFeatureViewModelMap.TryGetValue(e.PackageId, out relatedPackageModel))
            {
                f.SetupModel.Engine.Log(LogLevel.Verbose, "DetectRelatedMsiPackage: Failed to get BA.FeatureViewModel!");
                return;
            }

            // major upgrade processing overrides
            if (e.Operation == RelatedOperation.MajorUpgrade && IsIgnoredMajorUpgrade(e))
            {
                f.SetupModel.Engine.Log(
                    LogLevel.Standard,
                    $"DetectRelatedMsiPackage: Ignoring major upgrade for package '{e.PackageId}'.");
                // We must tell the bundle engine to not ignore this product.
                // ReSharper disable once PossibleNullReferenceException - If we made it this far, we know we have a non-null relatedPackageModel
                relatedPackageModel.PackageRelatedOperation = RelatedOperation.None;
                return;
            }
        }

        // This determines if the product encountered should indeed be ignored.
        private static bool IsIgnoredMajorUpgrade(DetectRelatedMsiPackageEventArgs e)
        {
            Property ignoredUpgradesProperty = f.SetupModel.LayoutSettings.Properties
                                                .FirstOrDefault(p => p.Id.Equals($"IgnoreMajorUpgrade_{e.PackageId}"));

            // We don't have ignored upgrades, return false;
            if (ignoredUpgradesProperty == null)
            {
                return false;
            }

            // check by detected product code, if found get upgrade code
            Func<FeatureViewModel, bool> isDetectedProductPackage =
                x => x.WixBAPackageProperties?.ProductCode != null && x.WixBAPackageProperties.ProductCode.Equals(e.ProductCode);

            FeatureViewModel detectedPackageModel = f.SetupViewModel.FeatureIdToFeatureViewModelMap.Select(x => x.Value)
                .FirstOrDefault(isDetectedProductPackage);

            if (detectedPackageModel == null)
            {
                return false;
            }

            string[] ignoredUpgradesArray = SplitIgnoredUpgradesString(ignoredUpgradesProperty.Value);
            return ignoredUpgradesArray.Contains(
                detectedPackageModel.WixBAPackageProperties.UpgradeCode,
                StringComparer.InvariantCultureIgnoreCase);
        }

        // This splits the property of comma-seperated upgrade codes to ignore and expands values.
        // It will extract any encountered runtime properties to their expanded runtime value during the split
        // for comparison to useful values.
        private static string[] SplitIgnoredUpgradesString(string ignoredUpgradesString)
        {
            var splitStringsArray = ignoredUpgradesString.Split(new char[] {','});

            for (int counter = 0; counter < splitStringsArray.Length; ++counter)
            {
                var splitItem = splitStringsArray[counter];

                // item may be runtime - expand runtime property
                if (splitItem.StartsWith("[") && splitItem.EndsWith("]"))
                {
                    var expandedRuntimeProperty = f.SetupModel.ExpandStringVariables(splitItem);
                    f.SetupModel.Engine.Log(
                        LogLevel.Standard,
                        $"Ignored Upgrade item {splitItem} is a runtime property. Expanding it to real value: {expandedRuntimeProperty}.");

                    splitStringsArray[counter] = expandedRuntimeProperty;
                }
            }
            return splitStringsArray;
        }

        private static readonly string[] PW_VERSIONS = { "10.04", "10.00", "08.11" };

        public static void OverridePwInstallDirectories(object sender, DetectCompleteEventArgs e) {
            // Read the registry for the ProjectWise Path value directly
            // This will not take into account conflicting Path values, it will just 
            // start looking for a Path in Specific versions if the Key with generic name doesnt exists on both registry views
            var genericKey = "SOFTWARE\\Bentley\\ProjectWise";
            var generic32 = BundleExtensionUtility.RegistrySearchString(genericKey, "Path", RegistryHive.LocalMachine, RegistryView.Registry32);
            var generic64 = BundleExtensionUtility.RegistrySearchString(genericKey, "Path", RegistryHive.LocalMachine, RegistryView.Registry64);

            foreach (var specific in PW_VERSIONS) {
                if (generic32 == null) {
                    generic32 = BundleExtensionUtility.RegistrySearchString($@"SOFTWARE\Bentley\ProjectWise\{specific}", "Path", RegistryHive.LocalMachine, RegistryView.Registry32);
                }
                if (generic64 == null) {
                    generic64 = BundleExtensionUtility.RegistrySearchString($@"SOFTWARE\Bentley\ProjectWise\{specific}", "Path", RegistryHive.LocalMachine, RegistryView.Registry64);
                }
            }

            if (generic32 != null) {
                f.SetupModel.SetStringVariable("InstallDirectory", generic32);
                if (ShouldDisableDirectory(generic32)) {
                    f.SetupModel.SetStringVariable("IsInstallDirectoryConfigurable", "no");
                }
            }
            if (generic64 != null) {
                f.SetupModel.SetStringVariable("InstallDirectory2", generic64);
                if (ShouldDisableDirectory(generic64)) {
                    f.SetupModel.SetStringVariable("IsInstallDirectory2Configurable", "no");
                }
            }
        }

        // the installation directory shall not be changable if there is already something installed
        private static bool ShouldDisableDirectory(string path) {
            var disable = true;
            try {
                disable = BundleExtensionUtility.FolderHasContent(path);
            } catch (Exception e) {
                var message = $"An exception occurred when checking path '{path}': {e.Message}";
                f.SetupModel.Engine.Log(LogLevel.Error, message);
            }
            return disable;
        }

        // Orchestration - re-use install path
        public static void OverrideOfInstallDirectory(object sender, DetectCompleteEventArgs e) {
            var path = BundleExtensionUtility.RegistrySearchString(@"SOFTWARE\Bentley\Orchestration Framework\Server", "InstallDir", RegistryHive.LocalMachine, RegistryView.Registry64);
            if (path != null) {
                f.SetupModel.SetStringVariable("OF_INSTALLDIR", path);
                f.SetupModel.SetStringVariable("OF_INSTALLDIR_CONFIGURABLE", "no");
            }
        }
    }
}
