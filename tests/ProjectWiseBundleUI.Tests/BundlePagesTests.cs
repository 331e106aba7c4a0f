/*
 * Drives the installer pages' logic over a small layout. The constructor creates the application
 * with Program.CreateApplication on a BurnEngine, loads the Layout XML, and plans an Install. The
 * layout links each feature to the features it needs through "<feature>_REQUIRES" and to its pages
 * through "<feature>_CONFIGURATIONPAGE", and each UISequence orders the pages for one action.
 * Results are read from static members of SetupModel, SetupViewModel and CustomBundleState and
 * from engine variables. That state is shared across tests, and parallel runs are turned off for
 * the assembly.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBAHost;
using Xunit;
using static WixInstallBA.WixInstallBA;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ProjectWiseBundleUI.Tests
{
    /// <summary>
    /// The installer pages' logic below their WPF windows (which cannot run here), over the bootstrapper application
    /// as the example host creates it. The path rules are Windows' own: under Mono, whose volume separator is '/',
    /// only a path one level below the root is whole and valid.
    /// </summary>
    public class BundlePagesTests
    {
        /// <summary>
        /// IntegrationServer is checked; it requires SqlExpress and Prerequisite and brings
        /// StoragePage and OFConfigPage. CachingServer is unchecked, so its AzurePage is not
        /// active. Forced has no other setting.
        /// </summary>
        const string Layout = @"<Layout>
            <Property Id='IntegrationServer_REQUIRES' Value='SqlExpress,Prerequisite'/>
            <Property Id='IntegrationServer_CONFIGURATIONPAGE' Value='StoragePage,OFConfigPage'/>
            <Property Id='CachingServer_CONFIGURATIONPAGE' Value='AzurePage'/>
            <UISequence Action='Install' Sequence='FeatureSelectionPage,StoragePage,OFConfigPage,AzurePage,SummaryPage'/>
            <UISequence Action='Modify' Sequence='FeatureSelectionPage,SummaryPage'/>
            <Feature Id='IntegrationServer' Name='Integration Server' Checked='true'/>
            <Feature Id='CachingServer' Name='Caching Server'/>
            <Feature Id='SqlExpress' Name='SQL Express'/>
            <Feature Id='Prerequisite' Visible='false' Checked='true'/>
            <Feature Id='Forced'/></Layout>";

        readonly BurnEngine m_engine = new BurnEngine();

        public BundlePagesTests()
        {
            var application = Program.CreateApplication(m_engine, LaunchAction.Install, Display.Full);
            var layoutFile = Path.Combine(Path.GetTempPath(), "bundle-ui-layout-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(layoutFile, Layout);
            // The layout is read during LoadLayout, so the file can be deleted right after.
            application.LoadLayout(layoutFile);
            File.Delete(layoutFile);
            // Tests that need another action set it themselves after this.
            SetupModel.PlannedAction = LaunchAction.Install;
        }

        /// <summary>
        /// Feature view models are looked up by their layout Id.
        /// </summary>
        static WixInstallBA.FeatureViewModel Feature(string id) => SetupViewModel.FeatureIdToFeatureViewModelMap[id];

        [Fact]
        public void FeatureSelectionNextChecksPrerequisitesAndShowsTheConfigurationPagesOfTheChosenFeatures()
        {
            // A feature named in FORCE_INSTALL_FEATURES is checked although no other feature
            // requires it.
            m_engine.Variables["FORCE_INSTALL_FEATURES"] = "Forced";

            CustomBundleState.EnablePrerequisites();
            // Pages of checked features become active in the order of the Install sequence.
            // AzurePage, whose feature is unchecked, gets its <page>_SHOW variable set to "no".
            CustomBundleState.EnableRequiredConfigurationPages();

            Assert.True(Feature("SqlExpress").IsChecked);
            Assert.True(Feature("Prerequisite").IsChecked);
            Assert.True(Feature("Forced").IsChecked);
            Assert.Equal(new[] { "StoragePage", "OFConfigPage" }, CustomBundleState.ActiveConfigurationPages);
            Assert.Equal("no", m_engine.Variables["AzurePage_SHOW"]);

            var summary = new SummarySettings();
            // The SummarySettings was made before the variables were set, yet it sees them, so the
            // check reads the <page>_CONFIGURED variables each time it is asked.
            Assert.False(summary.IsEverythingConfigured);
            SetupModel.SetStringVariable("StoragePage_CONFIGURED", "yes");
            SetupModel.SetStringVariable("OFConfigPage_CONFIGURED", "yes");
            Assert.True(summary.IsEverythingConfigured);
        }

        [Fact]
        public void ConfigurationPageTitleCountsTheActivePagesOfTheSequence()
        {
            CustomBundleState.EnableRequiredConfigurationPages();

            var settings = new OrchestrationFrameworkSettings("OFConfigPage");

            // OFConfigPage is second of the two active pages StoragePage and OFConfigPage, because
            // the inactive AzurePage and the other pages of the sequence are not counted. The name
            // is that of the feature whose CONFIGURATIONPAGE lists the page.
            Assert.Equal("Configuration (page 2 of 2): Integration Server", settings.TitleText);
        }

        [Fact]
        public void ModifyKeepsAFeatureThatTheUninstallOfAnotherStillNeeds()
        {
            // IntegrationServer is installed (Present) and unchecked in a Modify, so it is being
            // removed. Its REQUIRESDURINGUNINSTALL property must keep SqlExpress checked for that
            // removal.
            SetupModel.LayoutSettings.Properties.Add(new WixInstallBA.Property { Id = "IntegrationServer_REQUIRESDURINGUNINSTALL", Value = "SqlExpress" });
            SetupModel.PlannedAction = LaunchAction.Modify;
            Feature("IntegrationServer").FeatureNodeMachineState.PackageState = PackageState.Present;
            Feature("IntegrationServer").IsCheckedInFeatureTree = WixInstallBA.FeatureTreeNodeState.Unchecked;

            CustomBundleState.CheckPrerequisites();

            Assert.True(Feature("SqlExpress").IsChecked);
        }

        [Theory]
        [InlineData("", 1, "The path must not be empty.")]                  // Empty
        [InlineData("relative", 4, "The path is not valid.")]               // InvalidPath
        [InlineData("/opt/bentley", 2, "The path contains characters that are not valid.")] // InvalidCharacters: a second volume separator
        [InlineData("/bentley", 0, "")]                                     // Valid
        public void PathsAreValidatedBeforeTheyAreKept(string path, int validation, string message)
        {
            // The InlineData numbers are the PathValidation values named in the trailing comments:
            // 0 Valid, 1 Empty, 2 InvalidCharacters, 4 InvalidPath.
            var expected = (PathValidation)validation;
            Assert.Equal(expected, Utilities.ValidatePath(path));
            Assert.Equal(message, Utilities.GetPathValidationMessage(expected));
        }

        [Fact]
        public void TwoInstallDirectoriesMustDiffer()
        {
            var settings = new InstallDirectorySettings();

            // An invalid path shows its validation message and is not written to the
            // InstallDirectory variable.
            settings.InstallProgramFilesDirectory = "relative";
            Assert.Equal("The path is not valid.", settings.InvalidInstallProgramFilesDirectoryText);
            Assert.False(m_engine.Variables.ContainsKey("InstallDirectory"));

            settings.InstallProgramFilesDirectory = "/bentley";
            // The valid first directory is written to InstallDirectory. A second directory equal
            // to it sets SameDirectoriesText, and a different one clears it again.
            settings.InstallProgramFilesDirectory2 = "/bentley";
            Assert.Equal("/bentley", m_engine.Variables["InstallDirectory"]);
            Assert.Equal("The two install directories must not be the same.", settings.SameDirectoriesText);

            settings.InstallProgramFilesDirectory2 = "/bentley64";
            Assert.Equal(string.Empty, settings.SameDirectoriesText);
        }

        [Fact]
        public void StorageLocationPageKeepsAValidLocationAndIsConfigured()
        {
            // The page starts from the engine's existing storage location. Setting a new valid
            // location writes PWS_STORAGE_LOCATION, marks the page configured, and leaves no error
            // text.
            m_engine.Variables[StorageLocationSettings.STORAGE_LOCATION_VARIABLE] = "/storage";
            var settings = new StorageLocationSettings("StoragePage");

            settings.StorageLocation = "/storage2";

            Assert.Equal("/storage2", m_engine.Variables["PWS_STORAGE_LOCATION"]);
            Assert.Equal("yes", m_engine.Variables["StoragePage_CONFIGURED"]);
            Assert.Equal(string.Empty, settings.InvalidLocationText);
        }
    }
}
