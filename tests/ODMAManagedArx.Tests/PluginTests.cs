/*
 * Drives the plug-in the way the CAD host would, with the DMS client's settings supplied as
 * environment variables. Each test gets a new temporary folder that serves as both ODMA_APPDATA
 * and DMS_DATASOURCE, and the locale is fixed to en. The tests cover which menu groups stay loaded
 * after the extension application starts, whether the palette appears depending on DMS_DATASOURCE,
 * and undoing task dialog result overrides. The CAD host collection stops these tests from running
 * in parallel with others in that collection, since they share process-wide state.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using ODMAManagedArx;
using ODMAManagedArx.Utils;
using Xunit;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Tests
{
    // The host's part as the CAD system does it: it creates the plug-in's extension application and calls it,
    // and runs its commands. The DMS client's settings are the stand-in's environment variables.
    [Collection("CAD host")]
    public class PluginTests : IDisposable
    {
        /// <summary>
        /// A unique folder per test, because xUnit creates a new instance for each test.
        /// </summary>
        readonly string _appData = Path.Combine(Path.GetTempPath(), "odma_" + Guid.NewGuid().ToString("N"));

        public PluginTests()
        {
            Environment.SetEnvironmentVariable("ODMA_APPDATA", _appData);
            Environment.SetEnvironmentVariable("ODMA_LOCALE", "en");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _appData);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            // Deletes the folder recursively and ignores any IOException, including
            // DirectoryNotFoundException when the folder was never created, so cleanup cannot fail
            // a test.
            try { Directory.Delete(_appData, true); } catch (IOException) { }
        }

        static IExtensionApplication CreateExtensionApplication()
        {
            // Finds the extension application type by name in the plug-in assembly and creates it
            // with nonPublic true, so a non-public parameterless constructor is enough.
            Type type = typeof(PWLocaleMgr).Assembly.GetType("ODMAManagedArx.ExtApp");
            return (IExtensionApplication)Activator.CreateInstance(type, true);
        }

        [Fact]
        public void Start_UnloadsAStaleDmsMenuAndKeepsTheCurrentOne()
        {
            string support = Path.Combine(_appData, "AutoCAD", "support");
            // With ODMA_LOCALE set to en, the current menu must lie under support/en; the stale
            // group is the same menu file under support/de.
            string current = PWLocaleMgr.GetMenuFilePath();
            Assert.StartsWith(Path.Combine(support, "en"), current);
            var stale = AcApp.LoadMenuGroup(Path.Combine(support, "de", "idacad23_0menu.cuix"));
            var currentGroup = AcApp.LoadMenuGroup(current);
            // A menu group from outside the support folder, which Initialize must leave loaded.
            var other = AcApp.LoadMenuGroup(Path.Combine(Path.GetTempPath(), "acad.cuix"));
            try
            {
                var app = CreateExtensionApplication();
                // Initialize then Terminate, in the host's order; the assertions check what is
                // still loaded after both.
                app.Initialize();
                app.Terminate();

                Assert.False(stale.IsLoaded);
                Assert.True(currentGroup.IsLoaded);
                Assert.True(other.IsLoaded);
            }
            finally
            {
                // The stale group is not unloaded here, because Initialize is expected to have
                // unloaded it already.
                currentGroup.Unload();
                other.Unload();
            }
        }

        [Fact]
        public void Sfm_TogglesTheSessionFileManagerPalette_OnlyWithDmsOn()
        {
            // Without DMS_DATASOURCE, Sfm creates no palette set, so the static ps stays null.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            SessionFileManagerPallete.Sfm();
            Assert.Null(SessionFileManagerPallete.ps);

            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _appData);
            SessionFileManagerPallete.Sfm();
            var palette = SessionFileManagerPallete.ps;
            Assert.True(palette.Visible);
            Assert.Equal("SFMFormMain", palette.Palettes.Single().Value.GetType().Name);

            // RaiseSave makes the palette write its state into the global user configuration
            // section; a visible palette stores true under showsessionfilemanager.
            var settings = AcCoreApp.UserConfigurationManager.OpenGlobalSection();
            palette.RaiseSave(settings);
            Assert.Equal(true, settings.ReadProperty("showsessionfilemanager", null));

            // The second command hides the palette but keeps the same instance in ps.
            SessionFileManagerPallete.dmssessionfilemanager();
            Assert.False(palette.Visible);
            Assert.Same(palette, SessionFileManagerPallete.ps);
        }

        [Fact]
        public void TaskDialogOverride_IsUndoneOnRestore()
        {
            var dialogs = TaskDialog.HideableDialogSettingsDictionary;
            // An existing entry with result 6, so the test can check that restoring brings it back
            // instead of removing it.
            dialogs.Add(new HideableDialogSettings { Id = "Known", Result = 6 });

            // Override to 7, then restore by passing true: the entry returns to 6.
            AcadUtils.OverrideTaskDialogResult("Known", 7);
            AcadUtils.OverrideTaskDialogResult("Known", 7, true);
            Assert.Equal(6, dialogs["Known"].Result);

            // An id not yet in the dictionary is added by the override and removed again by the
            // restore.
            AcadUtils.OverrideTaskDialogResult("New", 2);
            Assert.Equal(2, dialogs["New"].Result);
            AcadUtils.OverrideTaskDialogResult("New", 2, true);
            Assert.False(dialogs.ContainsKey("New"));
        }
    }
}
