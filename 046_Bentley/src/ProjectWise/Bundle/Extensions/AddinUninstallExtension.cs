using WixInstallBA;
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    public class AddinUninstallExtension : IBeBootstrapperApplication
    {
        private const string UNINSTALLER_POSTFIX = "_Uninstaller";
        private const string UNINSTALLCODE_POSTFIX = "_UninstallCode";
        private const string MAXVERSION_POSTFIX = "_MaxVersion";
        private const string MINVERSION_POSTFIX = "_MinVersion";

        private Engine m_engine = null;
        private BootstrapperApplication m_baApplication = null;

        //Contains the package names and uninstall codes of the packages to be uninstalled or downgraded.
        private Dictionary<string, string> m_oldAddins = new Dictionary<string, string>();

        //Contains the package names and uninstall codes of the packages to be installed or upgraded.
        private Dictionary<string, string> m_newAddins = new Dictionary<string, string>();

        #region Overrides of IBeBootstrapperApplication

        /// <summary>
        /// Sets the BaApplication event callbacks.
        /// </summary>
        /// <param name="baApplication">Primary GUI controller for bootstrapper.</param>
        public void Register(BootstrapperApplication baApplication)
        {
            m_engine = baApplication.Engine;
            m_baApplication = baApplication;

            m_engine.Log(LogLevel.Standard, "Register Addin uninstall extension");

            //Execute the first function before WiX-Burn decides what to uninstall or upgrade.
            baApplication.DetectRelatedMsiPackage += baApplication_DetectRelatedMsiPackage;

            //Execute the second function before WiX-Burn plans what to uninstall or upgrade.
            baApplication.PlanBegin += baApplication_PlanBegin;
        }

        /// <summary>
        /// Sorts related Addin packages that would be downgraded into old and new Addins by their version limits.
        /// </summary>
        private void baApplication_DetectRelatedMsiPackage(object sender, DetectRelatedMsiPackageEventArgs e)
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:baApplication_DetectRelatedMsiPackage");
            if (e.Operation != RelatedOperation.Downgrade)
            {
                m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: no downgrade");
                return;
            }

            //Get variables for 'comparison by maxVersion' and 'comparison by minVersion'
            var maxVersion = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.FirstOrDefault(p => p.Id == e.PackageId + MAXVERSION_POSTFIX);
            var minVersion = WixInstallBA.WixInstallBA.SetupModel.LayoutSettings.Properties.FirstOrDefault(p => p.Id == e.PackageId + MINVERSION_POSTFIX);

            if (maxVersion == null && minVersion == null)
            {
                m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: no versions");
                m_newAddins.Add(e.PackageId, e.ProductCode);
                return;
            }

            if (maxVersion != null)
            {
                //maxVersion property exists
                m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: (maxVersion != null)");

                Version maxVersionCurrent = FormatMSIVersion(maxVersion.Value);
                if (maxVersionCurrent < e.Version)
                {
                    m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: maxVersion added");

                    m_newAddins.Add(e.PackageId, e.ProductCode);
                    return;
                }
            }

            if (minVersion != null)
            {
                //minVersion property exists
                m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: (minVersion != null)");

                Version minVersionCurrent = FormatMSIVersion(minVersion.Value);
                if (minVersionCurrent > e.Version)
                {
                    m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: lowerVersion added");

                    m_newAddins.Add(e.PackageId, e.ProductCode);
                    return;
                }
            }

            m_oldAddins.Add(e.PackageId, e.ProductCode);

            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension: added in-between");
        }
        /// <summary>
        /// Disables the uninstallers before they can ever be planned
        /// </summary>
        private void baApplication_PlanBegin(object sender, PlanBeginEventArgs e)
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:baApplication_DetectRelatedMsiPackage");

            // Sets state of the Uninstaller package to be disabled
            DisableUninstallers();

            foreach (var packageId in m_oldAddins.Keys)
            {
                var fvmFeatureAddin = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.First(f => f.Id == packageId);
                var fvmFeatureUninstall = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.First(f => f.Id == packageId + UNINSTALLER_POSTFIX);

                fvmFeatureUninstall.WixBAPackageProperties.DisplayName = fvmFeatureAddin.WixBAPackageProperties.DisplayName;

                //Plan the installing/modifying/uninstalling of this Uninstaller
                switch (WixInstallBA.WixInstallBA.SetupModel.PlannedAction)
                {
                    case LaunchAction.Install:
                        BeforePlanInstall(fvmFeatureAddin, fvmFeatureUninstall, false);
                        break;
                    case LaunchAction.Modify:
                        BeforePlanModify(fvmFeatureAddin, fvmFeatureUninstall, false);
                        break;
                    case LaunchAction.Uninstall:
                        fvmFeatureUninstall.FeatureNodeMachineState.PackageState = PackageState.Present;
                        break;
                }
                //Publish the uninstall code of this Uninstaller
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(packageId + UNINSTALLCODE_POSTFIX, m_oldAddins[packageId]);
            }
            foreach (var packageId in m_newAddins.Keys)
            {
                var fvmFeatureAddin = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.First(f => f.Id == packageId);
                var fvmFeatureUninstall = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.First(f => f.Id == packageId + UNINSTALLER_POSTFIX);

                fvmFeatureUninstall.WixBAPackageProperties.DisplayName = fvmFeatureAddin.WixBAPackageProperties.DisplayName;

                //Plan the installing/modifying/uninstalling of this Uninstaller
                switch (WixInstallBA.WixInstallBA.SetupModel.PlannedAction)
                {
                    case LaunchAction.Install:
                        BeforePlanInstall(fvmFeatureAddin, fvmFeatureUninstall, true);
                        break;
                    case LaunchAction.Modify:
                        BeforePlanModify(fvmFeatureAddin, fvmFeatureUninstall, true);
                        break;
                    case LaunchAction.Uninstall:
                        fvmFeatureUninstall.FeatureNodeMachineState.PackageState = PackageState.Present;
                        break;
                }
                //Publish the uninstall code of this Uninstaller
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(packageId + UNINSTALLCODE_POSTFIX, m_newAddins[packageId]);
            }
        }

        private void BeforePlanInstall(FeatureViewModel feature, FeatureViewModel uninstaller, bool newAddin)
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:BeforePlanInstall");

            //Consider the situation, where a new feature was added in an upgrade.
            //It is not the job of AddinUninstallExtension to remove the Addin in this situation
            if (feature.IsCheckedInFeatureTree == FeatureTreeNodeState.True && newAddin)
                return;

            //Tell the engine "I want to install this Uninstaller package."
            uninstaller.FeatureNodeRequestedState.PackageState = PackageState.Present;

            //Tell the engine "This package is not installed yet."
            uninstaller.FeatureNodeMachineState.PackageState = PackageState.Absent;

            //Tell the engine to install the addin even if it's already on the machine.
            //That is absolutely required when:
            //   * user intended to install an Addin anyway, (isInstallNecessary==true)
            //   * AND an older version of the Addin is already present (isUninstallNecessary==true)
            //So inform the engine of it's previous state
            if (feature.IsCheckedInFeatureTree == FeatureTreeNodeState.True)
            { 
                feature.FeatureNodeMachineState.PackageState = PackageState.Absent;
                feature.FeatureNodeMachineState.FeatureState = FeatureState.Absent;
            }
        }

        private void BeforePlanModify(FeatureViewModel addinFeature, FeatureViewModel uninstaller, bool isNewAddin)
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:BeforePlanModify");

            //If selected, the new version 'is already' installed, so don't install again.
            if(isNewAddin && addinFeature.IsCheckedInFeatureTree == FeatureTreeNodeState.True)
            {
                addinFeature.IsCheckedInFeatureTree = FeatureTreeNodeState.False; //don't install again
                return; //don't uninstall
            }

            //Tell the engine "I have previously installed this package."
            //Motivation: OpenROad sometimes does not play along. The engine checks if it's state is absent and tries to uninstall. That can't work if it's not there.
            uninstaller.FeatureNodeMachineState.PackageState = PackageState.Present;

            //Tell the engine "I want to uninstall this package."
            uninstaller.FeatureNodeRequestedState.PackageState = PackageState.Absent;
        }

        /// <summary>
        /// Disables all Addin uninstallers, so WiX does not plan them on its own.
        /// The uninstallers of the detected Addins are planned afterwards in baApplication_PlanBegin.
        /// </summary>
        private void DisableUninstallers()
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:DisableUninstallers");
            IEnumerable<FeatureViewModel> AllUninstallers = WixInstallBA.WixInstallBA.SetupViewModel.FlatenedFeatureList.Where(f => f.Id.EndsWith(UNINSTALLER_POSTFIX));
            foreach (var Uninstaller in AllUninstallers)
            {
                //Prevents uninstall when Addin Uninstallers are installed accotding to Wix.
                switch (WixInstallBA.WixInstallBA.SetupModel.PlannedAction)
                {
                    case LaunchAction.Install:
                        Uninstaller.FeatureNodeRequestedState.PackageState = PackageState.Absent;
                        break;
                    case LaunchAction.Modify:
                        Uninstaller.FeatureNodeMachineState.PackageState = PackageState.Present;
                        Uninstaller.FeatureNodeRequestedState.PackageState = PackageState.Present;
                        break;
                    case LaunchAction.Uninstall:
                        Uninstaller.FeatureNodeMachineState.PackageState = PackageState.Absent;
                        break;
                }
            }
        }

        /// <summary>
        /// Return a Version object from a string with a format like "#.#.###.####"
        /// </summary>
        /// <param name="versionString">Formatted version string.</param>
        /// <returns>Version object built from the first four fields of the string.</returns>
        private Version FormatMSIVersion(string versionString)
        {
            m_engine.Log(LogLevel.Standard, "AddinUninstallExtension:FormatMSIVersion");

            char[] delimiter = new char[] { '.' };
            string[] fields = versionString.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
            int majorBlock = Convert.ToInt32(fields[0]);
            int minorBlock = Convert.ToInt32(fields[1]);
            int buildRevisionBlock = Convert.ToInt32(fields[2] + fields[3]);
            return new Version(majorBlock, minorBlock, buildRevisionBlock);
        }

        #endregion Overrides of IBeBootstrapperApplication
    }
}
