/*
 * Checks the bundle extensions that shape the install plan, each run against a bootstrapper engine
 * built per test. Each test gives Bundle.Run an extension name, an optional layout of properties
 * and features, and an arrange callback that seeds the engine's variables, related MSI packages or
 * related bundles before the extension runs. The results are read back from the engine's variables
 * and from the shared map of feature view models in SetupViewModel.FeatureIdToFeatureViewModelMap.
 */
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Xunit;
using static WixInstallBA.WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions.Tests
{
    /// <summary>The extensions that shape the plan: add-in uninstallers and the DMS client bundle's features and folders.</summary>
    public class PlanTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so the registry is emptied before each one
        /// and values written by SetRegistry in one test do not reach the next.
        /// </summary>
        public PlanTests() => Bundle.ClearRegistry();

        /// <summary>
        /// AddinA has both version limits, AddinB only a maximum, and AddinC has nothing but an
        /// uninstaller feature and gets no related package, so it stands for an add-in that is not
        /// detected.
        /// </summary>
        const string AddinLayout = @"<Layout>
            <Property Id='AddinA_MaxVersion' Value='10.00.3.0010'/><Property Id='AddinA_MinVersion' Value='10.00.1.0000'/>
            <Property Id='AddinB_MaxVersion' Value='10.00.3.0010'/>
            <Feature Id='AddinA' Name='Add-in A' Checked='true'/><Feature Id='AddinA_Uninstaller'/>
            <Feature Id='AddinB' Name='Add-in B' Checked='true'/><Feature Id='AddinB_Uninstaller'/>
            <Feature Id='AddinC_Uninstaller'/></Layout>";

        // The limits are four-field versions whose last two fields make the MSI's build: 10.00.3.0010 is 10.0.30010.
        [Fact]
        public void AddinUninstallPlansTheUninstallerOfAnAddinBetweenItsVersionLimits()
        {
            var engine = Bundle.Run("AddinUninstallExtension", AddinLayout, arrange: e =>
            {
                // By the rule above, AddinA's limits are 10.0.10000 and 10.0.30010; its build
                // 20005 lies between them, so its uninstaller is planned.
                e.RelatedMsiPackages.Add(Bundle.Related("AddinA", "{A-OLD}", "10.0.20005", RelatedOperation.Downgrade));
                // AddinB's build 40000 is above its maximum build 30010, so it counts as a newer
                // add-in.
                e.RelatedMsiPackages.Add(Bundle.Related("AddinB", "{B-NEWER}", "10.0.40000", RelatedOperation.Downgrade));
            });

            var features = SetupViewModel.FeatureIdToFeatureViewModelMap;
            // The detected package's product code is copied into the "<feature>_UninstallCode"
            // variable.
            Assert.Equal("{A-OLD}", engine.Variables["AddinA_UninstallCode"]);
            Assert.Equal(PackageState.Present, features["AddinA_Uninstaller"].FeatureNodeRequestedState.PackageState);
            // The old add-in found as a related package is not taken as the AddinA feature being
            // installed.
            Assert.Equal(PackageState.Absent, features["AddinA"].FeatureNodeMachineState.PackageState);
            // The uninstaller takes its display name from the Name attribute of its add-in's
            // feature.
            Assert.Equal("Add-in A", features["AddinA_Uninstaller"].WixBAPackageProperties.DisplayName);

            // Above its maximum version the add-in is newer: its uninstaller stays off, as for any undetected one.
            Assert.Equal("{B-NEWER}", engine.Variables["AddinB_UninstallCode"]);
            // AddinB's code is still recorded on the line above, so the off state here comes from
            // the version comparison and not from a missing detection.
            Assert.Equal(PackageState.Absent, features["AddinB_Uninstaller"].FeatureNodeRequestedState.PackageState);
            Assert.Equal(PackageState.Absent, features["AddinC_Uninstaller"].FeatureNodeRequestedState.PackageState);
        }

        [Fact]
        public void AddinUninstallOnModifyUninstallsTheOldAddinAndKeepsTheNewerOne()
        {
            // Same layout and packages as the Install test, now under LaunchAction.Modify, where
            // the requested states come out the other way round.
            Bundle.Run("AddinUninstallExtension", AddinLayout, LaunchAction.Modify, arrange: e =>
            {
                e.RelatedMsiPackages.Add(Bundle.Related("AddinA", "{A-OLD}", "10.0.20005", RelatedOperation.Downgrade));
                e.RelatedMsiPackages.Add(Bundle.Related("AddinB", "{B-NEWER}", "10.0.40000", RelatedOperation.Downgrade));
            });

            var features = SetupViewModel.FeatureIdToFeatureViewModelMap;
            // Under Modify, A's uninstaller is reported as present on the machine and requested
            // absent, while on Install it was requested present.
            Assert.Equal(PackageState.Present, features["AddinA_Uninstaller"].FeatureNodeMachineState.PackageState);
            Assert.Equal(PackageState.Absent, features["AddinA_Uninstaller"].FeatureNodeRequestedState.PackageState);
            Assert.False(features["AddinB"].IsChecked); // the newer version is already there: not installed again
            // B's uninstaller, left off on Install, is requested present here, and B itself stays
            // unchecked.
            Assert.Equal(PackageState.Present, features["AddinB_Uninstaller"].FeatureNodeRequestedState.PackageState);
        }

        /// <summary>
        /// Row one: "ALL" without consent keeps ADDLOCAL but sets REMOVE to the integration feature
        /// with a leading comma; row two: the feature is removed from an explicit list and REMOVE
        /// stays unset; row three: consent "yes" changes nothing.
        /// </summary>
        [Theory]
        [InlineData("ALL", "", "ALL", ",MicroStationV8iIntegration")]
        [InlineData("Explorer,MicroStationV8iIntegration", "", "Explorer", null)]
        [InlineData("ALL", "yes", "ALL", null)]
        public void ClientBundleInstallsTheV8iIntegrationOnlyWithConsent(string addLocal, string consent, string expectedAddLocal, string expectedRemove)
        {
            var engine = Bundle.Run("ProjectWiseClientBundleExtension", arrange: e =>
            {
                e.Variables["ADDLOCAL"] = addLocal;
                e.Variables["Consent_V8i_Application_Integration"] = consent;
            });

            Assert.Equal(expectedAddLocal, engine.Variables["ADDLOCAL"]);
            // TryGetValue yields null when the extension never set REMOVE, so a null row expects
            // the variable to be absent and not merely empty.
            Assert.Equal(expectedRemove, engine.Variables.TryGetValue("REMOVE", out var remove) ? remove : null);
        }

        [Fact]
        public void ClientBundleHidesFeaturesWithoutAvailableSubFeatures()
        {
            // The first parent's only child is invisible; the second parent's child has no Visible
            // attribute.
            const string layout = @"<Layout>
                <Feature Id='ProjectWiseExplorerPackage_CADIntegration'><Feature Id='Cad1' Visible='false'/></Feature>
                <Feature Id='ProjectWiseExplorerPackage_RevitIntegration'><Feature Id='Revit1'/></Feature></Layout>";

            Bundle.Run("ProjectWiseClientBundleExtension", layout, display: Display.Full);

            var features = SetupViewModel.FeatureIdToFeatureViewModelMap;
            // A parent without a visible child is hidden and its selection disabled; a parent with
            // one stays visible.
            Assert.False(features["ProjectWiseExplorerPackage_CADIntegration"].IsVisible);
            Assert.False(features["ProjectWiseExplorerPackage_CADIntegration"].IsSelectionEnabled);
            Assert.True(features["ProjectWiseExplorerPackage_RevitIntegration"].IsVisible);
        }

        [Fact]
        public void ClientBundleDetectionKeepsTheInstalledFoldersAndReportsAnOlderBundle()
        {
            var client = Bundle.NewFolder(true);
            var orchestration = Bundle.NewFolder(false);
            // Detection reads the folders back from these registry values.
            Bundle.SetRegistry(@"SOFTWARE\Bentley\ProjectWise\10.00", "Path", client);
            Bundle.SetRegistry(@"SOFTWARE\Bentley\Orchestration Framework\Server", "InstallDir", orchestration);

            var engine = Bundle.Run("ProjectWiseClientBundleExtension", display: Display.Full, arrange: e =>
            {
                e.Variables["WixBundleVersion"] = "10.0.3.1";
                e.RelatedBundles.Add(Bundle.Related("{OLD-BUNDLE}", "{OLD-BUNDLE}", "10.0.2.0", RelatedOperation.MajorUpgrade));
            });

            // A folder found in the registry becomes the install directory and stops being
            // configurable; the same holds for OF_INSTALLDIR.
            Assert.Equal(client, engine.Variables["InstallDirectory"]);
            Assert.Equal("no", engine.Variables["IsInstallDirectoryConfigurable"]);
            Assert.Equal(orchestration, engine.Variables["OF_INSTALLDIR"]);
            Assert.Equal("no", engine.Variables["OF_INSTALLDIR_CONFIGURABLE"]);
            // OldPWDIServerFound receives the older bundle's version string.
            Assert.Equal("10.0.2.0", engine.Variables["OldPWDIServerFound"]);
        }

        [Fact]
        public void ClientBundleIgnoresTheMajorUpgradesItIsToldTo()
        {
            // The ignore list holds a literal code and a bracketed variable reference;
            // [KeptUpgradeCode] resolves to "{upgrade}", which matches the feature's UpgradeCode
            // "{UPGRADE}" only when the comparison ignores case.
            const string layout = @"<Layout><Property Id='IgnoreMajorUpgrade_Explorer' Value='{OTHER},[KeptUpgradeCode]'/>
                <Feature Id='Explorer' ProductCode='{INSTALLED}' UpgradeCode='{UPGRADE}'/></Layout>";

            Bundle.Run("ProjectWiseClientBundleExtension", layout, display: Display.Full, arrange: e =>
            {
                e.Variables["KeptUpgradeCode"] = "{upgrade}";
                e.RelatedMsiPackages.Add(Bundle.Related("Explorer", "{INSTALLED}", "10.0.0.1", RelatedOperation.MajorUpgrade));
            });

            // The matched entry turns the detected MajorUpgrade into None, so the feature is not
            // treated as upgrading the installed package.
            Assert.Equal(RelatedOperation.None, SetupViewModel.FeatureIdToFeatureViewModelMap["Explorer"].PackageRelatedOperation);
        }
    }
}
