/*
 * Tests the bundle's detection extensions. Each test writes registry keys, folders or environment
 * variables, runs one extension through Bundle.Run, and reads the variables, feature states or
 * side effects it leaves behind. The constructor clears the registry, and xUnit builds a new
 * instance for each test, so every test starts from an empty SOFTWARE key.
 */
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace Bentley.ProjectWise.Bundle.Extensions.Tests
{
    /// <summary>The detection extensions: Revit, AutoCAD and Office on the machine set the bundle's variables.</summary>
    public class DetectionTests
    {
        /// <summary>
        /// Marks the bundle as 64-bit for the extensions that read IsWin64Bundle.
        /// </summary>
        const string Win64Layout = "<Layout><Property Id='IsWin64Bundle' Value='yes'/></Layout>";

        public DetectionTests() => Bundle.ClearRegistry();

        [Fact]
        public void RevitDetectBeginSetsTheVariablesOfTheInstalledYearOnly()
        {
            // Only the 2021 key exists, so both forms of the 2021 flag are set and no 2022 flag
            // appears.
            Bundle.SetRegistry(@"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0409", "InstallationLocation", "/opt/revit2021");

            var variables = Bundle.Run("RevitAddinExtension", Win64Layout).Variables;

            Assert.Equal("1", variables["Revit2021_FOUND"]);
            Assert.Equal("1", variables["REVIT_2021_FOUND"]);
            Assert.False(variables.ContainsKey("Revit2022_FOUND"));
        }

        [Fact]
        public void AutoCadDetectBeginReportsProductsWhoseLocationExists()
        {
            // The first install points at a folder that exists, and the second at a path that is
            // never created, so only the first one counts.
            Bundle.SetRegistry(@"SOFTWARE\Autodesk\AutoCAD\R24.0\ACAD-4101:409", "AcadLocation", Bundle.NewFolder(false));
            Bundle.SetRegistry(@"SOFTWARE\Autodesk\AutoCAD\R24.1\ACAD-5101:409", "AcadLocation", Path.Combine(Bundle.Folder, "removed"));
            // The links let the extension see the version keys in their original case.
            Bundle.KeepCase(@"SOFTWARE\Autodesk\AutoCAD", "R24.0");
            Bundle.KeepCase(@"SOFTWARE\Autodesk\AutoCAD", "R24.1");

            var variables = Bundle.Run("AutoCADAddinExtension").Variables;

            Assert.Equal("1", variables["AutoCAD2021_FOUND"]);
            Assert.Equal("1", variables["AUTOCAD_2021_FOUND"]);
            Assert.Equal("acad-4101:409", variables["AutoCAD2021_ENU"]); // the key's name, in Mono's case
            Assert.False(variables.ContainsKey("AutoCAD2022_FOUND"));
        }

        static void InstallOffice(bool withPia)
        {
            // The install root is a folder that holds one file, and both install root keys point
            // at it.
            var office = Bundle.NewFolder(true);
            Bundle.SetRegistry(@"SOFTWARE\Microsoft\Office\16.0\Common\InstallRoot", "Path", office);
            Bundle.SetRegistry(@"SOFTWARE\Microsoft\Office\16.0\Word\InstallRoot", "Path", office);
            var components = Path.Combine(Bundle.Folder, "msi-components.txt");
            // When the interop assemblies are meant to be present, the components file holds one
            // line of a component id and the install folder; otherwise it is empty. MSI_COMPONENTS
            // names the file and stays set for the rest of the process.
            File.WriteAllText(components, withPia ? "{9FE736B7-B1EE-410C-8D07-082891C3DAC8} " + office + "\n" : "");
            System.Environment.SetEnvironmentVariable("MSI_COMPONENTS", components);
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void OfficeDetectBeginNeedsOfficeAndItsInteropAssemblies(bool withPia)
        {
            InstallOffice(withPia);

            var variables = Bundle.Run("OfficeAddinExtension").Variables;

            // Without the component line neither variable is set, even though the install roots
            // exist.
            Assert.Equal(withPia, variables.ContainsKey("Office2016_FOUND"));
            Assert.Equal(withPia, variables.ContainsKey("OFFICE_16_FOUND"));
        }

        [Fact]
        public void OfficeUpgradeForcesTheUninstallOfAnAddinWhoseOfficeIsGone()
        {
            const string layout = "<Layout><Feature Id='Explorer' Package='ProjectWiseExplorerPackage' ProductCode='{NEW}'/></Layout>";

            // The layout ties the Explorer feature to product code {NEW}, and the engine reports a
            // major upgrade of a related package with code {OLD}. With the registry cleared no
            // 2016 install is found, so the extension sets the forced uninstall flag.
            var engine = Bundle.Run("OfficeAddinExtension", layout, arrange: e =>
                e.RelatedMsiPackages.Add(Bundle.Related("Office2016", "{OLD}", "10.0.0.1", Microsoft.Tools.WindowsInstallerXml.Bootstrapper.RelatedOperation.MajorUpgrade)));

            Assert.Equal("1", engine.Variables["FORCE_UNINSTALL_OFFICE_2016"]);
        }

        [Theory]
        [InlineData(false, true)]
        [InlineData(true, false)]
        public void OfficeFeaturesAreDisabledWithoutTheirDotNet(bool dotNetInstalled, bool disabled)
        {
            // The key is written in both cases; only the InstallSuccess value counts as installed.
            Bundle.SetRegistry(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.0\Setup", dotNetInstalled ? "InstallSuccess" : "Other", 1);
            // Word2016 sits inside Addins and depends on Office2016_FOUND.
            const string layout = "<Layout><Feature Id='Addins'><Feature Id='Word2016'><FeatureCondition Condition='Office2016_FOUND = 1'/></Feature></Feature></Layout>";

            // The message seeded here is what a disabled feature shows as its comment.
            Bundle.Run("OfficeAddinExtension", layout, arrange: e => e.Variables["Error_NetInstallationForOfficeNotFound"] = "needs .NET 3.5");

            // The setup view model is static, so it still holds the features of the run that just
            // finished.
            var word = WixInstallBA.WixInstallBA.SetupViewModel.FeatureIdToFeatureViewModelMap["Word2016"];
            Assert.Equal(disabled, word.IsDisabled);
            Assert.Equal(disabled ? "needs .NET 3.5" : null, word.Comments);
        }

        [Fact]
        public void OfficeApplyCompleteRemovesTheOldUninstallHelper()
        {
            var log = Path.Combine(Bundle.Folder, "patcher.log");
            var patcher = Path.Combine(Bundle.Folder, "addinpatcher_uninstall.sh");
            // The script only writes its arguments to the log, so the test can see how it was
            // called.
            File.WriteAllText(patcher, "#!/bin/sh\necho \"$@\" > " + log + "\n");
            System.Diagnostics.Process.Start("chmod", "+x " + patcher).WaitForExit();
            const string layout = "<Layout><Feature Id='Patcher' Package='AddinPatcher' ProductCode='{PATCHER}'/></Layout>";

            // Approving the script under addinpatcher_uninstall lets the extension launch it; the
            // log then holds the patcher's product code, which Trim strips of echo's newline.
            Bundle.Run("OfficeAddinExtension", layout, arrange: e => e.ApprovedExes["addinpatcher_uninstall"] = patcher);

            Assert.Equal("{PATCHER}", File.ReadAllText(log).Trim());
        }
    }
}
