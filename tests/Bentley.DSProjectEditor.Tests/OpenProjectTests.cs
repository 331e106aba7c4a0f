/*
 * Tests that the editor, started as its App, opens a data-shortcut project picked through the DMS
 * client and reopens it from the recent list of a later session. The static constructor runs once
 * per run and does three things: it points the registry and the user settings at a fresh temporary
 * root, copies the client assembly into a client bin folder, and registers that folder. Each test
 * instance then writes two projects into a data source and sets DMS_DATASOURCE and DMS_WORKDIR to
 * it. Dispose clears those variables and deletes only the data source.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using CivilDataShortcut;
using Microsoft.Win32;
using Xunit;

// the editor's DMS services are one for the process (WDManager.Dms, Dms.Provider): one test at a time
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.DSProjectEditor.Tests
{
    // The editor started as its program starts (App), with the DMS client found as the editor finds it (the registry
    // names the client's folder, whose bin holds the provider, the stand-in of stubs/idodma_mgd), over a data source
    // whose project holds a data-shortcut project package. Mono keeps the registry in MONO_REGISTRY_PATH.
    public class OpenProjectTests : IDisposable
    {
        /// <summary>
        /// The uuid written into the Road package's history part, and expected back as the opened
        /// project's ID.
        /// </summary>
        const string ProjectId = "Road-0f8fad5b-d9cb-469f-a165-70867728950e";
        /// <summary>
        /// One root for the whole run, shared by every instance; the registry, settings, client and
        /// work folders under it outlive each test, and only the data source is rebuilt per test.
        /// </summary>
        static readonly string s_root = Path.Combine(Path.GetTempPath(), "dseopen_" + Guid.NewGuid().ToString("N"));
        readonly string _datasource = Path.Combine(s_root, "ds");

        static OpenProjectTests()
        {
            // These variables are set before the registry is first written below, so the key
            // created next lands under the root.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(s_root, "registry"));
            // the editor's user settings (its recent lists) are the tests' own too: Mono keeps them under XDG_DATA_HOME
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(s_root, "data"));
            string client = Path.Combine(s_root, "client");
            Directory.CreateDirectory(Path.Combine(client, "bin"));
            // No overwrite is needed, because the root's name holds a new Guid, so the destination
            // never exists yet.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "client", "idodma_mgd.dll"), Path.Combine(client, "bin", "idodma_mgd.dll"));
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Bentley\ProjectWise\ProjectWise Explorer"))
                key.SetValue("PathName", client);
            // If the registry folder is missing after the write, the key went to the machine's
            // registry; throwing here makes every test in the class fail instead.
            if (!Directory.Exists(Path.Combine(s_root, "registry")))
                throw new InvalidOperationException("The registry is not the tests' own: they would change the machine's.");
        }

        public OpenProjectTests()
        {
            // The ids the tests use match these numbers: document id 7 gives D7 and folder id 1
            // gives F1.
            WriteProject("Project A", 1, "Road", 7, ProjectId, "road works");
            WriteProject("Project B", 2, "Bridge", 8, "Bridge-6a2f41a3-c54c-4b0e-9d3a-13a2b9f6e8d1", "bridge works");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _datasource);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(s_root, "work"));
        }

        /// <summary>
        /// Lays out one project folder with three pieces: a .project file with its id and name, a
        /// package whose ShortcutsHistory.xml part carries the project uuid and description, and a
        /// props file under .docs with the package's document id, version and state. The uuid and
        /// description are pasted into the XML unescaped, so they must not hold quotes or angle
        /// brackets.
        /// </summary>
        void WriteProject(string folder, int folderId, string name, int documentId, string projectId, string description)
        {
            string project = Path.Combine(_datasource, folder);
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=" + folderId + "\nname=" + folder + "\n");
            using (Package package = Package.Open(Path.Combine(project, name + ".CivilDSProj"), FileMode.Create))
            {
                PackagePart part = package.CreatePart(new Uri("/_Shortcuts/ShortcutsHistory.xml", UriKind.Relative), "text/xml");
                using (var writer = new StreamWriter(part.GetStream()))
                    writer.Write("<History><ShortProjectID uuid=\"" + projectId + "\" desc=\"" + description + "\" /></History>");
            }
            File.WriteAllText(Path.Combine(project, ".docs", name + ".CivilDSProj.props"), "id=" + documentId + "\nversion=1\nstate=in\n");
        }

        /// <summary>
        /// Clearing the variables leaves each test without a data source until its own constructor
        /// sets one again.
        /// </summary>
        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Directory.Delete(_datasource, true);
        }

        [Fact]
        public void OpenProject_OpensTheProjectThatTheUserPicksInTheDms()
        {
            // Making the App runs the editor's start-up, after which WDManager.Dms is expected to
            // be the client provider.
            var app = new App { MainWindow = new System.Windows.Window() };
            Assert.IsType<CivilDmsProvider>(WDManager.Dms);
            Assert.True(WDManager.Dms.IsDmsEnabled());
            var vm = new ProjectEditorViewModel();
            object ui = Dms.Provider.UI;
            // The provider's UI is set through reflection to answer the open dialog with D7, so
            // the command opens without user input.
            ui.GetType().GetProperty("Selection").SetValue(ui, new List<string> { @"::ODMA\DMS\D7!Cds" });

            vm.OpenProjectCmdExecute(null);

            ProjectNodeView node = vm.OpenedProjects.Single();
            Assert.StartsWith("Road", node.Name);
            Assert.Equal(ProjectId, node.ProjectModel.Project.ID);
            Assert.Equal("road works", node.ProjectModel.Project.Description);
            Assert.Equal(@"::ODMA\DMS\D7!Cds", node.ProjectModel.Document.OdmaId);
            // The folder remembered is F1, the one holding the opened document.
            Assert.Equal(@"::ODMA\DMS\F1!Cds", DatasourceSessionSettings.LastUsedProjectFolder);
        }

        [Fact]
        public void RecentProject_OpensAgainFromTheRecentListOfTheNextSession()
        {
            var app = new App { MainWindow = new System.Windows.Window() };
            object ui = Dms.Provider.UI;
            // Disposing the first view model ends the first session, and the next view model
            // expects the recent list that session saved.
            using (var first = new ProjectEditorViewModel())
                foreach (string odmaid in new[] { @"::ODMA\DMS\D7!Cds", @"::ODMA\DMS\D8!Cds" })
                {
                    ui.GetType().GetProperty("Selection").SetValue(ui, new List<string> { odmaid });
                    first.OpenProjectCmdExecute(null);
                }

            // the next session reads the recent projects from the settings that the first one saved; the menu names each by its file
            var vm = new ProjectEditorViewModel { ProjectView = false };
            // The order the test expects is the order of opening: Road first, then Bridge.
            Assert.Equal(new[] { "Road.CivilDSProj", "Bridge.CivilDSProj" }, vm.RecentListViewModel.Items.Select(i => i.Name));
            RecentListItem recent = vm.RecentListViewModel.Items.Single(i => i.Odmaid == @"::ODMA\DMS\D7!Cds");
            recent.OpenRecentProjectCmd.Execute(null);

            ProjectViewModel project = vm.OpenedProjects.Single().ProjectModel;
            // ProjectView starts false and is expected true once the recent project opens, and the
            // project is expected to open writable.
            Assert.Equal(new object[] { @"::ODMA\DMS\D7!Cds", false, true }, new object[] { project.Document.OdmaId, project.IsReadOnly, vm.ProjectView });
            // Reopening from the list is expected not to add a second entry for the same document.
            Assert.Single(vm.RecentListViewModel.Items, i => i.Odmaid == recent.Odmaid);
        }
    }
}
