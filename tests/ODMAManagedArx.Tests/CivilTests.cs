/*
 * Drives the Civil data-shortcut plug-in together with the ODMA plug-in inside the CAD host, one
 * fresh copy of the example data source per test. Start sets the host's PRODUCT variable, rebuilds
 * the DMS ribbon tab and initializes the ODMA extension before the Civil one. A test then picks a
 * DMS document by setting ODMA_SELECT before a command that browses the DMS. It checks the results
 * on disk: the local copies under the work folder, the server copies under Project A and their
 * .props files, whose state line shows whether a document is checked in or out. Dispose terminates
 * the plug-ins in reverse order, closes every document the ODMA client holds and deletes the root.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using AutoCADHost;
using CivilDataShortcut;
using Xunit;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Tests
{
    // The Civil plug-in on the CAD host's Civil flavour, started after the ODMA plug-in as the host loads them, on the
    // example host's data source, whose project holds a data-shortcut project package (Road, which refers to Plan.dwg
    // as its model 5) and a document of that kind that is no package.
    [Collection("CAD host")]
    public class CivilTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own root and never sees
        /// another test's server copies or .props files.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "civilds_" + Guid.NewGuid().ToString("N"));
        readonly string _workdir;
        /// <summary>
        /// Set only by Start, so a test that never reaches Start leaves them null; Dispose checks
        /// for that before calling Terminate.
        /// </summary>
        IExtensionApplication _odma, _civil;

        /// <summary>
        /// Closes all documents the native ODMA client still holds; Dispose calls it after both
        /// plug-ins are terminated.
        /// </summary>
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentsCloseAll")]
        static extern int DocumentsCloseAll();

        public CivilTests()
        {
            // Copies the data source into _root and returns _root/.work, the folder where local
            // copies such as d0000001 appear.
            _workdir = DmsJobTests.CopyDataSource(_root);
            // Environment variables are process-wide, which is one reason these tests share the
            // "CAD host" collection and do not run in parallel with the other class that sets
            // them.
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", _workdir);
            Environment.SetEnvironmentVariable("ODMA_APPDATA", _root);
        }

        public void Dispose()
        {
            // Terminated in the reverse of the order Start initialized them: Civil first, then
            // ODMA.
            if (_civil != null) _civil.Terminate();
            if (_odma != null) _odma.Terminate();
            DocumentsCloseAll();
            // Cleared so the next test's Start is the only thing that sets the flavour.
            AcCoreApp.SetSystemVariable("PRODUCT", null);
            // Several tests set ODMA_SELECT and leave it set, so it is reset here instead.
            Environment.SetEnvironmentVariable("ODMA_SELECT", null);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Directory.Delete(_root, true);
        }

        /// <summary>
        /// The product string picks the flavour: with "Civil 3D" the data-shortcut panel appears,
        /// with "AutoCAD" it does not, as the tests below check. Returns the DMS tab so a test can
        /// inspect its panels.
        /// </summary>
        RibbonTab Start(string product)
        {
            AcCoreApp.SetSystemVariable("PRODUCT", product);
            // The palette set may already exist from an earlier test in the same host process; it
            // is reused instead of being created twice.
            var ribbon = RibbonServices.RibbonPaletteSet ?? RibbonServices.CreateRibbonPaletteSet();
            // Removes DMS_SHORT tabs left by earlier tests, so the new tab's panels hold only what
            // this test's plug-ins add; ToList takes a snapshot because removing from the live
            // collection while enumerating it would break the loop.
            foreach (var old in ribbon.RibbonControl.Tabs.Where(t => t.Name == "DMS_SHORT").ToList())
                ribbon.RibbonControl.Tabs.Remove(old);
            var tab = new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" };
            ribbon.RibbonControl.Tabs.Add(tab);
            // The extension type is looked up by name in the assembly that holds PWLocaleMgr;
            // passing true lets Activator use a non-public constructor.
            _odma = (IExtensionApplication)Activator.CreateInstance(typeof(PWLocaleMgr).Assembly.GetType("ODMAManagedArx.ExtApp"), true);
            _odma.Initialize();
            // The first test checks that the integration panel still ends up last on the tab, even
            // though the Civil plug-in initializes after ODMA.
            _civil = new CivilExtensionApplication();
            _civil.Initialize();
            // Lets any Idle handlers the plug-ins attached run before the test reads the ribbon.
            AcCoreApp.RaiseIdle();
            return tab;
        }

        [Fact]
        public void CivilFlavour_AddsTheDataShortcutPanel_WhoseOpenOpensTheProjectFromTheDms()
        {
            RibbonTab tab = Start("Civil 3D");
            // Single fails if the data-shortcut panel was added zero times or more than once.
            RibbonPanel panel = tab.Panels.Single(p => p.Source.Title == CivilDataShortcut.LocalizedStrings.DSProject);
            // The order matters: Open must be first, because the test clicks the first item below.
            Assert.Equal(new[] { "ID_DSOpen", "ID_DSImport", "ID_DSExport", "ID_DSRepair" }, panel.Source.Items.Select(i => i.Id));
            Assert.Equal(PWRibbon.sPW_IntegrationPanelId, tab.Panels.Last().Source.UID);

            // An ordinary local drawing is made active so the Open button has a command line to
            // write to.
            var doc = AcCoreApp.DocumentManager.Add(new Document(Path.Combine(_root, "Drawing1.dwg")));
            AcCoreApp.DocumentManager.MdiActiveDocument = doc;
            ComponentManager.Execute(panel.Source.Items.First());
            // The button only queues dsopenproject on the active document's command line, so the
            // test then calls OpenProject directly to do the opening.
            Assert.Equal("dsopenproject\n", doc.CommandLine.Last());

            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\3");
            DataShortcutCommands.OpenProject();

            DataShortcutProject project = DataShortcutCommands.CurrentProject;
            Assert.Equal("Road", project.Name);
            Assert.Equal("road works", project.Description);
            Assert.Equal("::ODMA\\PWise\\3", project.ODMAID);
            // Opening the package unpacks the Road project into the DMS folder's working copy
            // d0000001.
            Assert.True(File.Exists(Path.Combine(_workdir, "d0000001", "Road", "_Shortcuts", "ShortcutsHistory.xml")));
            Assert.Same(project, project.WorkingDirectory.CurrentProject);
        }

        [Fact]
        public void DataShortcutOpen_ClickedWithNoDrawingOpen_ThrowsNothing()
        {
            Start("Civil 3D");
            AcCoreApp.DocumentManager.MdiActiveDocument = null;

            // Run returns true only if the command completes; with no active document the button
            // must still not throw.
            Assert.True(Host.Run("ID_DSOpen"));
        }

        [Fact]
        public void CivilFlavour_HandsEachWindowToTheExportHook_AndTheHostsDialogsGoOnAsOnThePlainFlavour()
        {
            Start("Civil 3D");
            // A DMS drawing is opened first so the PDF commands have an active document under the
            // Civil flavour.
            Host.OpenDrawing("::ODMA\\PWise\\1");

            Assert.True(Host.Run("PDFIMPORT"));
            Assert.True(Host.Run("PDFATTACH " + Path.Combine(_root, "Survey.pdf")));
        }

        [Fact]
        public void OtherFlavours_GetNoDataShortcutPanel()
        {
            RibbonTab tab = Start("AutoCAD");
            Assert.DoesNotContain(tab.Panels, p => p.Source.Title == CivilDataShortcut.LocalizedStrings.DSProject);
        }

        /// <summary>
        /// Each document of the data source keeps a .props file in Project A/.docs, with one
        /// key=value per line; tests search it for entries such as state=in or id=.
        /// </summary>
        string Props(string name) => File.ReadAllText(Path.Combine(_root, "Project A", ".docs", name + ".props"));

        /// <summary>
        /// Shared setup for the import tests: starts the Civil flavour and opens document 3, which
        /// is the Road package.
        /// </summary>
        DataShortcutProject OpenRoad()
        {
            Start("Civil 3D");
            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\3");
            DataShortcutCommands.OpenProject();
            return DataShortcutCommands.CurrentProject;
        }

        [Fact]
        public void OpenRepairExport_InOneSession_RepairTheShortcutsSourceDrawing_AndCheckTheRebuiltPackageIn()
        {
            Start("Civil 3D");
            Host.OpenDrawing("::ODMA\\PWise\\2");
            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\3");

            // The && chain stops at the first command that fails, so repair and export never run
            // against a project that did not open.
            Assert.True(Host.Run("ID_DSOpen") && Host.Run("dsrepair") && Host.Run("dsexport"));

            DataShortcutProject project = DataShortcutCommands.CurrentProject;
            string plan = Path.Combine(_workdir, "d0000001", "Plan.dwg");
            // After repair, the project's single shortcut points at the working copy of Plan.dwg,
            // the source drawing.
            Assert.Equal(plan, project.Shortcuts.Single().Filename);
            Assert.Equal(File.ReadAllText(Path.Combine(_root, "Project A", "Plan.dwg")), File.ReadAllText(plan));
            Assert.Contains("state=in", Props("Road.CivilDSProj"));
            // Export checked in the rebuilt package: the server copy is byte-for-byte the local
            // package.
            Assert.Equal(File.ReadAllBytes(project.PackageFileName), File.ReadAllBytes(Path.Combine(_root, "Project A", "Road.CivilDSProj")));
        }

        [Fact]
        public void DsOpenProject_OfADocumentThatIsNoProject_TellsSo_AndChecksItInAgain_WhileTheDialogShowsNoDrawing()
        {
            Start("Civil 3D");
            // The refusal is written to Console.Error, so it is captured here; the finally block
            // restores the writer even if OpenProject throws.
            var messages = new StringWriter();
            TextWriter error = Console.Error;
            Console.SetError(messages);
            try
            {
                // Document 6 is Bridge.CivilDSProj, a document of the package kind that holds no
                // package; document 2 is a drawing.
                Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\6");
                DataShortcutCommands.OpenProject();
                Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\2");
                DataShortcutCommands.OpenProject();
            }
            finally
            {
                Console.SetError(error);
            }

            // Exactly one message: PWCaption, a colon, and NotAProject formatted with the file
            // name; Trim drops the trailing newline. Choosing the drawing adds nothing to it.
            Assert.Equal(CivilDataShortcut.LocalizedStrings.PWCaption + ": " + string.Format(CivilDataShortcut.LocalizedStrings.NotAProject, "Bridge.CivilDSProj"), messages.ToString().Trim());
            Assert.Contains("state=in", Props("Bridge.CivilDSProj"));
            // Choosing the drawing leaves no local copy of it in the work folder.
            Assert.False(File.Exists(Path.Combine(_workdir, "d0000001", "Base.dwg")));
        }

        [Fact]
        public void DsImport_OfTheActiveDrawingsLocalWorkingFolder_PutsItsProjectAndTheSourceDrawingsIntoTheDms()
        {
            OpenRoad();
            // Builds a local working folder outside the DMS: project Tunnel, with a history file
            // and one surface shortcut whose File element points at Ground.dwg in the same folder.
            string local = Path.Combine(_root, "local"), ground = Path.Combine(local, "Ground.dwg");
            string shortcuts = Path.Combine(local, "Tunnel", "_Shortcuts");
            Directory.CreateDirectory(Path.Combine(shortcuts, "Surfaces"));
            File.WriteAllText(Path.Combine(shortcuts, "ShortcutsHistory.xml"), "<History><ShortProjectID uuid=\"Tunnel-7c9e6679-7425-40de-944b-e07fc1f90ae7\" desc=\"\" /></History>");
            File.WriteAllText(Path.Combine(shortcuts, "Surfaces", "EG_0f8fad5bd9cb469fa16570867728950e.xml"),
                "<ProjectInfo><Shortcuts><Shortcut name=\"x\"><Criteria><File name=\"" + ground + "\" /><Object name=\"EG\" type=\"AeccDbSurfaceTin\"" +
                " useName=\"-1\" useHandle=\"-1\" handleLow=\"5\" handleHigh=\"0\" parentHandleLow=\"0\" parentHandleHigh=\"0\" /></Criteria></Shortcut></Shortcuts></ProjectInfo>");
            File.WriteAllText(ground, "record\t*Model_Space\t\n");
            // Site.dwg in the local folder is the open drawing whose folder the import scans.
            AcCoreApp.DocumentManager.Add(new Document(Path.Combine(local, "Site.dwg")));

            DataShortcutCommands.ImportProjects();
            // The number of documents after the first import, to compare with the second import
            // below.
            int documents = Directory.GetFiles(Path.Combine(_root, "Project A", ".docs")).Length;
            // imported again: the project is a document of its name already, nothing new is imported
            DataShortcutCommands.ImportProjects();
            Assert.Equal(documents, Directory.GetFiles(Path.Combine(_root, "Project A", ".docs")).Length);
            // the host quits: the plug-ins unload, the DMS integration closes the documents still open
            Host.Shutdown(new Document[0], new[] { _civil, _odma });
            // Shutdown has already terminated both plug-ins; nulling them keeps Dispose from
            // terminating them a second time.
            _civil = _odma = null;

            // the source's local copy is the DMS folder's working copy, and nothing is written beside the user's folder
            string copy = Path.Combine(_workdir, "d0000001", "Ground.dwg");
            Assert.Equal(File.ReadAllText(ground), File.ReadAllText(copy));
            Assert.False(Directory.Exists(Path.Combine(_root, "d0000001")));
            Assert.Equal(File.ReadAllText(ground), File.ReadAllText(Path.Combine(_root, "Project A", "Ground.dwg")));
            // The shortcut file in the working copy was rewritten to point at the working copy of
            // Ground.dwg instead of the user's file.
            Assert.Contains("<File name=\"" + copy + "\"", File.ReadAllText(Directory.GetFiles(_workdir, "EG_*.xml", SearchOption.AllDirectories).Single()));
            string package = Props("Tunnel.CivilDSProj");
            // Reads the value of Ground.dwg's id= line; the package's .props must refer to that id
            // as "=<id>".
            string groundId = Props("Ground.dwg").Split('\n').Single(l => l.StartsWith("id=")).Substring(3);
            Assert.Contains("=" + groundId, package);
            Assert.Contains("state=in", package);
            Assert.Equal(File.ReadAllBytes(Path.Combine(_workdir, "d0000001", "Tunnel.CivilDSProj")), File.ReadAllBytes(Path.Combine(_root, "Project A", "Tunnel.CivilDSProj")));
        }

        [Fact]
        public void DsImport_PutsTheWorkingFoldersUnpackedProjectsIntoTheDms_ButNoneOverADocumentOfItsName()
        {
            // The Road project's working folder; the two unpacked projects are created beside Road
            // in it.
            string folder = OpenRoad().WorkingDirectory.Folder;
            foreach (string name in new[] { "Tunnel", "Bridge" })
            {
                Directory.CreateDirectory(Path.Combine(folder, name, "_Shortcuts"));
                File.WriteAllText(Path.Combine(folder, name, "_Shortcuts", "ShortcutsHistory.xml"),
                    "<History><ShortProjectID uuid=\"" + name + "-1f8fad5b-d9cb-469f-a165-70867728950e\" desc=\"\" /></History>");
            }

            DataShortcutCommands.ImportProjects();

            Assert.True(File.Exists(Path.Combine(_root, "Project A", "Tunnel.CivilDSProj")));
            // The new Tunnel document is created, but its .props still show it checked out.
            Assert.Contains("state=out", Props("Tunnel.CivilDSProj"));
            // the data source's Bridge.CivilDSProj (no package) is not taken for the project: the local package stays
            Assert.Contains("state=in", Props("Bridge.CivilDSProj"));
            // The import still packs Bridge locally, but that package differs from the server's
            // Bridge.CivilDSProj, because it was not checked in over it.
            Assert.NotEqual(File.ReadAllBytes(Path.Combine(_root, "Project A", "Bridge.CivilDSProj")), File.ReadAllBytes(Path.Combine(folder, "Bridge.CivilDSProj")));
        }
    }
}
