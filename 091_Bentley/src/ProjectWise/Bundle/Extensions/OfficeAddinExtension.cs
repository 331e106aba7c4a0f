/*
 * Hooks a WiX bootstrapper application's detect and apply events to control Office add-in
 * features. When detection begins, it probes each release in s_officeReleases and sets engine
 * string variables when both the Office install and its PIA components are found. When detection
 * completes, it disables features whose conditions name those variables if the required .NET
 * runtime is missing. While detecting related packages, it flags a forced add-in uninstall for an
 * Office version that is no longer installed. After a successful apply, it launches an approved
 * uninstall helper for the patcher package. Register must run first, because every handler uses
 * the engine it stores.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using System.Collections.ObjectModel;
using Microsoft.Win32;
using System.IO;
using System.Security.Principal;
using Bentley.Bundle.Extensions;
using static WixInstallBA.WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    internal class OfficeAddinExtension : WixInstallBA.IBeBootstrapperApplication
    {

        private Engine m_engine = null;

        private BootstrapperApplication m_baApplication = null;

        #region static fields



        // BA name formats
        private static string s_variableFormat = "Office{0}_FOUND";
        /// <summary>
        /// The two formats take different fields: s_variableFormat uses Name ("2016" gives
        /// Office2016_FOUND), and this one uses Version ("16" gives OFFICE_16_FOUND, or
        /// OFFICE_16_FOUND_X64 when the 64-bit registry view matched).
        /// </summary>
        private static string s_featureConditionVariableFormat = "OFFICE_{0}_FOUND";
        /// <summary>
        /// Name of a bundle variable whose text, if set, becomes the comment on each feature
        /// disabled for a missing .NET runtime.
        /// </summary>
        private static string s_netNotFound = "Error_NetInstallationForOfficeNotFound";
        /// <summary>
        /// Formatted with the Office name, e.g. FORCE_UNINSTALL_OFFICE_2016, and set to "1" during
        /// major-upgrade detection.
        /// </summary>
        private static string s_uninstallConditionVariableFormat = "FORCE_UNINSTALL_OFFICE_{0}";

        /// <summary>
        /// Office releases probed during detection. Win64 is left false here and is overwritten by
        /// IsInstalled with the view of the registry entry that matched. The four RegistryKeys
        /// cover the same two values in both the 32-bit and the 64-bit view.
        /// </summary>
        private static OfficeApplication[] s_officeReleases = new[] {
        new OfficeApplication("16", "2016") {
         RegistryRoot = "SOFTWARE\\Microsoft\\Office\\16.0\\",
         RegistryKeys = new [] {
            new RegistryEntry() { Key = "Common\\InstallRoot", Name = "Path", Win64 = false } ,
            new RegistryEntry() { Key = "Common\\InstallRoot\\Virtual", Name = "Virtualshared", Win64 = false },
            new RegistryEntry() { Key = "Common\\InstallRoot", Name = "Path", Win64 = true } ,
            new RegistryEntry() { Key = "Common\\InstallRoot\\Virtual", Name = "Virtualshared", Win64 = true } },
         PIAComponents = new Dictionary<string, string> {
          { "Word",       "{9FE736B7-B1EE-410C-8D07-082891C3DAC8}" },
          { "Excel",      "{C8A65ABE-3270-4FD7-B854-50C8082C8F39}" },
          { "PowerPoint", "{813139AD-6DAB-4DDD-8C6D-0CA30D073B41}" },
          { "Outlook",    "{F9F828D5-9F0B-46F9-9E3E-9C59F3C5E136}" },
          { "Visio",      "{C1713368-12A8-41F1-ACA1-934B01AD6EEB}" },
          { "Project",    "{1C50E422-24FA-44A9-A120-E88280C8C341}" }
        }
        }
      };

        /// <summary>
        /// Checked in order in the 32-bit view; the first key that opens decides DotNetDetected's
        /// result from whether its value exists.
        /// </summary>
        private static readonly RegistryEntry[] s_dotNetRegistryKeys = new[] {
        new RegistryEntry() { Key = "SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.0\\Setup", Name = "InstallSuccess", Win64 = false },
        new RegistryEntry() { Key = "SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.5", Name = "Install", Win64 = false }
      };

        /// <summary>
        /// Fallback check: the mscorlib path relative to the Windows folder, and the minimum
        /// ProductVersion it must reach.
        /// </summary>
        private static readonly string s_mscorlibPath = "Microsoft.NET\\Framework\\v2.0.50727\\mscorlib.dll";
        private static readonly string s_mscorlibVersion = "2.0.50727.41";

        #endregion

        #region public methods

        /// <summary>
        /// Stores the engine and application, then subscribes the four handlers; calling it twice
        /// would subscribe each handler twice.
        /// </summary>
        public void Register(BootstrapperApplication baApplication)
        {
            this.m_engine = baApplication.Engine;
            this.m_baApplication = baApplication;
            this.m_engine.Log(LogLevel.Standard, "Register Office Addin Extension");
            baApplication.DetectBegin += new EventHandler<DetectBeginEventArgs>(baApplication_DetectBegin);
            baApplication.DetectRelatedMsiPackage += new EventHandler<DetectRelatedMsiPackageEventArgs>(baApplication_DetectRelatedMsiPackage);
            baApplication.DetectComplete += new EventHandler<DetectCompleteEventArgs>(baApplication_DetectComplete);
            this.m_baApplication.ApplyComplete += new EventHandler<ApplyCompleteEventArgs>(baApplication_ApplyComplete);
        }

        private void baApplication_ApplyComplete(object sender, ApplyCompleteEventArgs e)
        {
            this.m_engine.Log(LogLevel.Standard, "baApplication_ApplyComplete begin");
            // A non-zero status means the apply failed, so no helper is launched.
            if (e.Status != 0)
            {
                // skip execution if setup failed.
                return;
            }

            string productCode = "";
            // Finds the feature whose package id is AddinPatcher; its product code becomes the
            // argument to the approved executable, and if there is no such feature or the code is
            // empty, nothing runs.
            WixInstallBA.FeatureViewModel patcherFeature = SetupViewModel.FeatureNodes.FirstOrDefault((x) => x.WixBAPackageProperties.Package.Equals("AddinPatcher"));
            if (patcherFeature != null)
            {
                productCode = patcherFeature.WixBAPackageProperties.ProductCode;
            }

            if (string.IsNullOrEmpty(productCode))
            {
                return;
            }

            this.m_engine.Log(LogLevel.Standard, "Removing old product uninstall helper with product code " + productCode);
            // Runs the executable the bundle approved under the id addinpatcher_uninstall, with no
            // parent window handle.
            this.m_engine.LaunchApprovedExe(IntPtr.Zero, "addinpatcher_uninstall", productCode);
        }

        private void baApplication_DetectComplete(object sender, DetectCompleteEventArgs e)
        {
            // Runs after detection, so the variables set in DetectBegin and the feature tree are
            // both available; each top-level node is walked in turn.
            ObservableCollection<WixInstallBA.FeatureViewModel> features = WixInstallBA.WixInstallBA.SetupViewModel.FeatureNodes;
            if (features != null)
            {
                foreach (WixInstallBA.FeatureViewModel feature in features)
                {
                    DisableOfficeFeaturesRecursively(feature);
                }
            }
        }

        private void baApplication_DetectBegin(object sender, DetectBeginEventArgs e)
        {
            this.m_engine.Log(LogLevel.Standard, "Detecting Microsoft Office...");

            foreach (OfficeApplication office in s_officeReleases)
            {
                // IsInstalled must run before office.Win64 is read below, because it sets Win64
                // from the registry view where Office was found.
                bool addin = office.IsInstalled();
                bool pia = office.IsPIAInstalled();

                string appName = office.Name;

                // Build the name of the variable that is set by this extension
                string variable = string.Format(s_variableFormat, appName);

                // Build the name of the variable to find if the feature that depends on an installed Office Version should be enabled
                string featureCondition = string.Format(s_featureConditionVariableFormat, office.Version);
                if (office.Win64)
                {
                    featureCondition += "_X64";

                }
                this.m_engine.Log(LogLevel.Standard, $"Microsoft Office {appName} Installation found: {addin}");
                this.m_engine.Log(LogLevel.Standard, $"Microsoft Office {appName} PIA found: {pia}");

                // Variables are only ever set to "1" here; when either check fails they are left
                // as they were, not cleared.
                if (pia && addin)
                {
                    this.m_engine.StringVariables[variable] = "1";
                    this.m_engine.StringVariables[featureCondition] = "1";
                }
            }
        }

        private void baApplication_DetectRelatedMsiPackage(object sender, DetectRelatedMsiPackageEventArgs e)
        {
            // Only major upgrades are handled; every other related operation is ignored.
            if (e.Operation == RelatedOperation.MajorUpgrade)
            {
                this.m_engine.Log(LogLevel.Standard, "Detected previously installed addin version " + e.PackageId);
                string previousOfficeVersion = "";
                // Only the package id office2016, matched case-insensitively through ToLower, maps
                // to an Office version; any other package returns.
                if (e.PackageId.ToLower().Equals("office2016"))
                {
                    previousOfficeVersion = "2016";
                    
                } else
                {
                    return;
                }

                // find/remove nothing, no current client specified.
                // if the newly detected package is the currently installed package (by product Code)
                // then do nothing and let rest of BA continue.
                string productCode = "";
                // Product code of the running bundle's explorer package; if it is missing, or
                // equals the detected product's code, nothing is flagged.
                WixInstallBA.FeatureViewModel explorerFeature = SetupViewModel.FeatureNodes.FirstOrDefault((x) => x.WixBAPackageProperties.Package.Equals("ProjectWiseExplorerPackage"));
                if (explorerFeature != null)
                {
                    productCode = explorerFeature.WixBAPackageProperties.ProductCode;
                }

                if (string.IsNullOrEmpty(productCode))
                {
                    return;
                }

                if (string.Equals(e.ProductCode, productCode))
                {
                    return;
                }

                foreach (OfficeApplication office in s_officeReleases)
                {
                    // The flag is set only when the old package's Office version is no longer
                    // detected, e.g. a 2016 add-in left behind after Office 2016 was removed.
                    if (string.Equals(office.Name, previousOfficeVersion) && !office.IsInstalled())
                    {
                        this.m_engine.Log(LogLevel.Standard, "Removed application uninstall required for " + e.PackageId);
                        // Build the name of the variable that forces the uninstall of the add-in for this Office version
                        string onUninstallCondition = string.Format(s_uninstallConditionVariableFormat, previousOfficeVersion);
                        this.m_engine.StringVariables[onUninstallCondition] = "1";
                    }
                }
            }
        }

        /// <summary>
        /// Recursively disables features if the required runtime for a plugin to work is not found.
        /// </summary>
        /// <param name="feature">The feature to check.</param>
        private void DisableOfficeFeaturesRecursively(WixInstallBA.FeatureViewModel feature)
        {
            // The .NET check is repeated at every level of the recursion; when it passes, no
            // feature is touched.
            if (DotNetDetected())
            {
                return;
            }

            // A feature with no SubFeatures collection is skipped entirely, even if its own
            // condition names an Office variable.
            if (feature == null || feature.SubFeatures == null)
                return;

            // Once a feature matches, its whole subtree is disabled and its children are not
            // inspected separately.
            if (IsOfficeConditionFound(feature))
            {
                // disable feature and recursively all children
                DisableFeatureRecursively(feature);
            }
            else
            {
                // Check child features
                foreach (WixInstallBA.FeatureViewModel subFeature in feature.SubFeatures)
                {
                    DisableOfficeFeaturesRecursively(subFeature);
                }
            }
        }

        private bool IsOfficeConditionFound(WixInstallBA.FeatureViewModel feature)
        {
            // A feature matches when any of its non-empty conditions contains an
            // Office{Name}_FOUND name as a substring and the feature is currently selectable, e.g.
            // a condition "Office2016_FOUND = 1" on a selectable feature.
            List<WixInstallBA.FeatureCondition> fcon = feature.FeatureNodeFromLayout.FeatureConditions;
            if (fcon == null)
                return false;

            foreach (WixInstallBA.FeatureCondition con in fcon)
            {
                if (string.IsNullOrEmpty(con.Condition))
                    continue;

                foreach (OfficeApplication office in s_officeReleases)
                {
                    string officeVariable = string.Format(s_variableFormat, office.Name);

                    if (0 > con.Condition.IndexOf(officeVariable))
                        continue;

                    if (feature.IsSelectionEnabled) return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Disables the given feature and all subfeatures.
        /// </summary>
        /// <param name="feature">The feature to disable.</param>
        private void DisableFeatureRecursively(WixInstallBA.FeatureViewModel feature)
        {
            feature.IsDisabled = true;

            // The message is read on every call; if the variable is unset or empty, the feature
            // keeps its existing Comments.
            string dotNetRequired = m_engine.StringVariables[s_netNotFound];
            if (!string.IsNullOrEmpty(dotNetRequired))
                feature.Comments = dotNetRequired;

            if (feature.SubFeatures == null)
            {
                return;
            }

            foreach (WixInstallBA.FeatureViewModel subFeature in feature.SubFeatures)
            {
                DisableFeatureRecursively(subFeature);
            }
        }

        /// <summary>
        /// Checks if .Net Installation meets plugin requirements.
        /// </summary>
        /// <returns>True if dot net installation meets addin requirements.</returns>
        private bool DotNetDetected()
        {
            foreach (var regEntry in s_dotNetRegistryKeys)
            {
                // Opened in the 32-bit view with read access; a key that does not open moves on to
                // the next entry.
                using (var key = WixInstallBA.RegistryKeyX.LocalMachine32.OpenSubKey(regEntry.Key, WixInstallBA.REGOPTIONS.KEY_READ))
                {
                    if (key != null)
                    {
                        object val = key.GetValue(regEntry.Name);
                        // Returns at the first key that exists, true only if the named value is
                        // present; the value's content is not checked and later entries are not
                        // consulted.
                        return (val != null);
                    }
                }
            }

            // Reached only when none of the listed keys exists; the path is the parent of the
            // System folder joined with the mscorlib path.
            string file = Path.Combine(BundleExtensionUtility.WindowsFolder, s_mscorlibPath);
            string fileVersion = BundleExtensionUtility.GetFileVersion(file);
            if (!string.IsNullOrEmpty(fileVersion))
                return (0 <= fileVersion.CompareTo(s_mscorlibVersion));

            return false;
        }
        #endregion
    }
}
