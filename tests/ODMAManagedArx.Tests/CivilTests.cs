using System;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using CivilDataShortcut;
using Xunit;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Tests
{
    // The Civil plug-in on the CAD host's Civil flavour, started after the ODMA plug-in as the host loads them, on a
    // data source whose project holds a data-shortcut project package.
    [Collection("CAD host")]
    public class CivilTests : IDisposable
    {
        const string ProjectId = "Road-0f8fad5b-d9cb-469f-a165-70867728950e";
        readonly string _root = Path.Combine(Path.GetTempPath(), "civilds_" + Guid.NewGuid().ToString("N"));
        readonly string _workdir;
        IExtensionApplication _odma, _civil;

        [DllImport("idodmacl", EntryPoint = "odmaClient_documentsCloseAll")]
        static extern int DocumentsCloseAll();

        public CivilTests()
        {
            _workdir = Path.Combine(_root, ".work");
            string project = Path.Combine(_root, "Project A");
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=1\nname=Project A\n");
            using (Package package = Package.Open(Path.Combine(project, "Road.CivilDSProj"), FileMode.Create))
            {
                PackagePart part = package.CreatePart(new Uri("/_Shortcuts/ShortcutsHistory.xml", UriKind.Relative), "text/xml");
                using (var writer = new StreamWriter(part.GetStream()))
                    writer.Write("<History><ShortProjectID uuid=\"" + ProjectId + "\" desc=\"road works\" /></History>");
                // an alignment of Plan.dwg, under the path it had when it was made; the package refers to Plan.dwg as model 5
                part = package.CreatePart(new Uri("/_Shortcuts/Alignments/Main_0f8fad5bd9cb469fa16570867728950e.xml", UriKind.Relative), "text/xml");
                using (var writer = new StreamWriter(part.GetStream()))
                    writer.Write("<ProjectInfo><Shortcuts><Shortcut name=\"x\"><Criteria><File name=\"C:\\old\\Plan.dwg\" ModelId=\"5\" />" +
                                 "<Object name=\"Main\" type=\"AeccDbAlignment\" useName=\"-1\" useHandle=\"-1\" handleLow=\"4\" handleHigh=\"0\"" +
                                 " parentHandleLow=\"0\" parentHandleHigh=\"0\" /></Criteria></Shortcut></Shortcuts></ProjectInfo>");
            }
            File.WriteAllText(Path.Combine(project, ".docs", "Road.CivilDSProj.props"), "id=7\nversion=1\nstate=in\nref.5=1\n");
            File.WriteAllText(Path.Combine(project, "Plan.dwg"), "plan");
            File.WriteAllText(Path.Combine(project, ".docs", "Plan.dwg.props"), "id=1\nversion=1\nstate=in\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", _workdir);
            Environment.SetEnvironmentVariable("ODMA_APPDATA", _root);
        }

        public void Dispose()
        {
            if (_civil != null) _civil.Terminate();
            if (_odma != null) _odma.Terminate();
            DocumentsCloseAll();
            AcCoreApp.SetSystemVariable("PRODUCT", null);
            Environment.SetEnvironmentVariable("ODMA_SELECT", null);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Directory.Delete(_root, true);
        }

        RibbonTab Start(string product)
        {
            AcCoreApp.SetSystemVariable("PRODUCT", product);
            var ribbon = RibbonServices.RibbonPaletteSet ?? RibbonServices.CreateRibbonPaletteSet();
            foreach (var old in ribbon.RibbonControl.Tabs.Where(t => t.Name == "DMS_SHORT").ToList())
                ribbon.RibbonControl.Tabs.Remove(old);
            var tab = new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" };
            ribbon.RibbonControl.Tabs.Add(tab);
            _odma = (IExtensionApplication)Activator.CreateInstance(typeof(PWLocaleMgr).Assembly.GetType("ODMAManagedArx.ExtApp"), true);
            _odma.Initialize();
            _civil = new CivilExtensionApplication();
            _civil.Initialize();
            AcCoreApp.RaiseIdle();
            return tab;
        }

        [Fact]
        public void CivilFlavour_AddsTheDataShortcutPanel_WhoseOpenOpensTheProjectFromTheDms()
        {
            RibbonTab tab = Start("Civil 3D");
            RibbonPanel panel = tab.Panels.Single(p => p.Source.Title == CivilDataShortcut.LocalizedStrings.DSProject);
            Assert.Equal(new[] { "ID_DSOpen", "ID_DSImport", "ID_DSExport", "ID_DSRepair" }, panel.Source.Items.Select(i => i.Id));
            Assert.Equal(PWRibbon.sPW_IntegrationPanelId, tab.Panels.Last().Source.UID);

            var doc = AcCoreApp.DocumentManager.Add(new Document(Path.Combine(_root, "Drawing1.dwg")));
            AcCoreApp.DocumentManager.MdiActiveDocument = doc;
            ComponentManager.Execute(panel.Source.Items.First());
            Assert.Equal("dsopenproject\n", doc.CommandLine.Last());

            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\7");
            DataShortcutCommands.OpenProject();

            DataShortcutProject project = DataShortcutCommands.CurrentProject;
            Assert.Equal("Road", project.Name);
            Assert.Equal("road works", project.Description);
            Assert.Equal("::ODMA\\PWise\\7", project.ODMAID);
            Assert.True(File.Exists(Path.Combine(_workdir, "d0000001", "Road", "_Shortcuts", "ShortcutsHistory.xml")));
            Assert.Same(project, project.WorkingDirectory.CurrentProject);
        }

        [Fact]
        public void OtherFlavours_GetNoDataShortcutPanel()
        {
            RibbonTab tab = Start("AutoCAD");
            Assert.DoesNotContain(tab.Panels, p => p.Source.Title == CivilDataShortcut.LocalizedStrings.DSProject);
        }

        string Props(string name) => File.ReadAllText(Path.Combine(_root, "Project A", ".docs", name + ".props"));

        DataShortcutProject OpenRoad()
        {
            Start("Civil 3D");
            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\7");
            DataShortcutCommands.OpenProject();
            return DataShortcutCommands.CurrentProject;
        }

        [Fact]
        public void DsRepair_FindsTheShortcutsSourceDrawingThroughItsDmsReference()
        {
            DataShortcutProject project = OpenRoad();
            DataShortcutCommands.RepairReferences();
            string plan = Path.Combine(_workdir, "d0000001", "Plan.dwg");
            Assert.Equal(plan, project.Shortcuts.Single().Filename);
            Assert.Equal("plan", File.ReadAllText(plan));
        }

        [Fact]
        public void DsExport_ChecksTheRebuiltPackageIn()
        {
            DataShortcutProject project = OpenRoad();
            Assert.Contains("state=out", Props("Road.CivilDSProj"));
            DataShortcutCommands.ExportProject();
            Assert.Contains("state=in", Props("Road.CivilDSProj"));
            Assert.Equal(File.ReadAllBytes(project.PackageFileName), File.ReadAllBytes(Path.Combine(_root, "Project A", "Road.CivilDSProj")));
        }

        [Fact]
        public void DsImport_PutsTheWorkingFoldersUnpackedProjectsIntoTheDms()
        {
            string folder = OpenRoad().WorkingDirectory.Folder;
            Directory.CreateDirectory(Path.Combine(folder, "Bridge", "_Shortcuts"));
            File.WriteAllText(Path.Combine(folder, "Bridge", "_Shortcuts", "ShortcutsHistory.xml"),
                "<History><ShortProjectID uuid=\"Bridge-1f8fad5b-d9cb-469f-a165-70867728950e\" desc=\"\" /></History>");

            DataShortcutCommands.ImportProjects();

            Assert.True(File.Exists(Path.Combine(_root, "Project A", "Bridge.CivilDSProj")));
            Assert.Contains("state=out", Props("Bridge.CivilDSProj"));
        }
    }
}
