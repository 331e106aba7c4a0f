using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using Interop.ACSMCOMPONENTS24_1Lib;
using Xunit;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Tests
{
    // The plug-in's jobs on a folder-tree data source with a project of two drawings and a sheet set, started as the
    // CAD host starts it (its IExtensionApplication). The host's ribbon holds the DMS tab of the loaded DMS menu.
    [Collection("CAD host")]
    public class DmsJobTests : IDisposable
    {
        readonly string _root = Path.Combine(Path.GetTempPath(), "odmads_" + Guid.NewGuid().ToString("N"));
        readonly string _workdir;
        readonly IExtensionApplication _app;

        // the ODMA client's open, as the ARX's native part calls it before it hands the local copy to the host
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
        static extern int DocumentOpen(string odmaId, StringBuilder path, int size, int silent, ref int openMode, int type);

        [DllImport("idodmacl", EntryPoint = "odmaClient_documentsCloseAll")]
        static extern int DocumentsCloseAll();

        public DmsJobTests()
        {
            _workdir = Path.Combine(_root, ".work");
            string project = Path.Combine(_root, "Project A");
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=1\nname=Project A\n");
            AddDocument(project, "Plan.dwg", 1, "plan v1");
            AddDocument(project, "Base.dwg", 2, "base v1");
            AddDocument(project, "Set.dst", 3, "set v1");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", _workdir);
            Environment.SetEnvironmentVariable("ODMA_APPDATA", _root);

            var ribbon = RibbonServices.RibbonPaletteSet ?? RibbonServices.CreateRibbonPaletteSet();
            foreach (var old in ribbon.RibbonControl.Tabs.Where(t => t.Name == "DMS_SHORT").ToList())
                ribbon.RibbonControl.Tabs.Remove(old);
            ribbon.RibbonControl.Tabs.Add(new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" });

            _app = (IExtensionApplication)Activator.CreateInstance(typeof(PWLocaleMgr).Assembly.GetType("ODMAManagedArx.ExtApp"), true);
            _app.Initialize();
            AcCoreApp.RaiseIdle();
        }

        public void Dispose()
        {
            _app.Terminate();
            DocumentsCloseAll();
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            foreach (var file in Directory.GetFiles(_root, "*", SearchOption.AllDirectories))
                File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(_root, true);
        }

        static void AddDocument(string project, string name, int id, string content)
        {
            File.WriteAllText(Path.Combine(project, name), content);
            File.WriteAllText(Path.Combine(project, ".docs", name + ".props"), "id=" + id + "\nversion=1\nstate=in\ndescription=" + name + "\n");
        }

        string Props(string name) => File.ReadAllText(Path.Combine(_root, "Project A", ".docs", name + ".props"));

        string Open(int id, int mode)
        {
            var path = new StringBuilder(255);
            Assert.Equal(0, DocumentOpen("::ODMA\\PWise\\" + id, path, 255, 16, ref mode, 0));
            return path.ToString();
        }

        [Fact]
        public void DmsRibbon_IsPresent_AndSwitchesTheIntegrationOffAndOn()
        {
            RibbonTab tab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.Single(t => t.Name == "DMS_SHORT");
            RibbonItem button = tab.Panels.Single(p => p.Source.UID == PWRibbon.sPW_IntegrationPanelId).Source.Items.First();
            Assert.Equal(LocalizedStrings.DisableIntegration, button.Text.Trim());

            ComponentManager.Execute(button);
            Assert.False(DmsOnOffProvider.Instance.DmsEnabled);
            Assert.Equal(LocalizedStrings.EnableIntegration, button.Text.Trim());

            ComponentManager.Execute(button);
            Assert.True(DmsOnOffProvider.Instance.DmsEnabled);
            Assert.Equal(LocalizedStrings.DisableIntegration, button.Text.Trim());
        }

        [Fact]
        public void DmsSwitch_IsRefused_WhileDmsDocumentsAreOpen()
        {
            string local = Open(1, 0);
            Assert.False(DmsOnOffProvider.Instance.CanChangeState);
            DmsOnOffProvider.Instance.DmsEnabled = false;
            Assert.True(DmsOnOffProvider.Instance.DmsEnabled);
        }

        // The host's drawing compare dialog as the compare hook meets it: its two drawings' combo boxes, its options
        // (the drawings, whether the compare may run, the document list) and its warning.
        class CompareDialog : System.Windows.Window
        {
            readonly CompareOptions mOptions = new CompareOptions();

            public CompareDialog(string firstDrawing, string secondDrawing)
            {
                var panel = new System.Windows.Controls.DockPanel();
                panel.Children.Add(new System.Windows.Controls.ComboBox { Uid = "TextBox_DWG_1", Name = "First_ComboBox", Text = firstDrawing });
                panel.Children.Add(new System.Windows.Controls.ComboBox { Uid = "TextBox_DWG_2", Name = "Second_ComboBox", Text = secondDrawing });
                Content = panel;
            }

            public CompareOptions Options => mOptions;
            public string Warning { get; private set; }
            string WarningMsg() => "";
            void UpdateWarningDisplay(string message) { Warning = message; }
        }

        public class CompareOptions
        {
            public string FirstDrawing { get; set; }
            public string SecondDrawing { get; set; }
            public bool CompareEnabled { get; set; }
            public System.Collections.ObjectModel.ObservableCollection<string> DocList { get; } = new System.Collections.ObjectModel.ObservableCollection<string>();
            public static bool IsValidFilePath(string path) => File.Exists(path);
        }

        // the host's COMPARE command: it opens the compare dialog, and the user compares the two drawings
        class CompareCommand : System.Windows.Input.ICommand
        {
            public Func<CompareDialog> OpenDialog;
            public CompareDialog Dialog;
            public event EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) => true;
            public void Execute(object parameter)
            {
                Dialog = OpenDialog();
                Dialog.Show();
                Dialog.DialogResult = true;
            }
        }

        [Fact]
        public void DrawingCompare_FromTheStartTab_PointsTheDmsDrawingsXrefsAtTheirLocalCopies()
        {
            string plan = Open(1, 1);
            var xref = new BlockTableRecord { Name = "Base", IsFromExternalReference = true, PathName = @"C:\old\Base.dwg" };
            var doc = AcCoreApp.DocumentManager.Add(new Document(plan));
            ((BlockTable)doc.Database.BlockTableId.GetObject(OpenMode.ForWrite)).Add(xref);
            string local = Path.Combine(_root, "Local.dwg");
            File.WriteAllText(local, "local v1");
            AcCoreApp.DocumentManager.MdiActiveDocument = null; // the host's start tab: no drawing is active
            var command = new CompareCommand { OpenDialog = () => new CompareDialog(plan, local) };

            ComponentManager.ApplicationMenu.RaiseOpening();
            ComponentManager.Execute(new RibbonButton { Tag = "COMPARE", CommandHandler = command });

            Assert.Equal(plan, command.Dialog.Options.FirstDrawing);
            Assert.True(command.Dialog.Options.CompareEnabled);
            Assert.Equal(Path.Combine(_workdir, "d0000001", "Base.dwg"), xref.PathName);
            Assert.Equal("base v1", File.ReadAllText(xref.PathName));
            Assert.Contains("state=in", Props("Base.dwg"));
        }

        [Fact]
        public void TitleBlocks_TakeTheDocumentsProperties()
        {
            string plan = Open(1, 0);
            var doc = AcCoreApp.DocumentManager.Add(new Document(plan));
            var table = (BlockTable)doc.Database.BlockTableId.GetObject(OpenMode.ForRead);
            var paper = (BlockTableRecord)table[BlockTableRecord.PaperSpace].GetObject(OpenMode.ForWrite);
            var block = new BlockReference { Name = "TITLEBLOCK" };
            paper.AppendEntity(block);
            var version = new AttributeReference { Tag = "VERSION", TextString = "?" };
            var title = new AttributeReference { Tag = "TITLE", TextString = "?" };
            var other = new AttributeReference { Tag = "SCALE", TextString = "1:50" };
            block.AppendAttribute(version);
            block.AppendAttribute(title);
            block.AppendAttribute(other);
            var updater = new TbUpdater();

            Assert.True(updater.UpdateTitleblocks(plan, "::ODMA\\PWise\\1", TBUpdateType.UpdateDrawing));
            Assert.Equal("1", version.TextString);
            Assert.Equal("Plan.dwg", title.TextString);
            Assert.Equal("1:50", other.TextString);

            Assert.False(updater.UpdateTitleblocks(Path.Combine(_workdir, "none.dwg"), "::ODMA\\PWise\\1", TBUpdateType.UpdateDrawing));
        }

        [Fact]
        public void SheetSet_OpenedFromTheDms_IsManaged_AndSavedBackAndCheckedInOnClose()
        {
            string local = Open(3, 0);
            Assert.Contains("state=out", Props("Set.dst"));
            SheetSetMgr.Instance.CurrentSheetSetPostedToOpen(local, false);
            var hostManager = new AcSmSheetSetMgr();
            AcSmDatabase db = hostManager.OpenDatabase(local, false);

            db.GetSheetSet().SetName("Set");
            Assert.True(SheetSetMgr.Instance.ODMAIdIsManagedDatabase("::ODMA\\PWise\\3"));
            Assert.Equal(@"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A\Set.dst (1.0)", SheetSetMgr.Instance.getDatabaseLocationWithVersion("Set"));

            File.WriteAllText(local, "set v2");
            hostManager.Close(db);

            Assert.Null(SheetSetMgr.Instance.getDatabaseDescrByAcSmDatabase(db));
            Assert.Equal("set v2", File.ReadAllText(Path.Combine(_root, "Project A", "Set.dst")));
            Assert.Contains("state=in", Props("Set.dst"));
        }
    

        [Fact]
        public void SheetSet_NewSheet_IsStoredInTheDmsAsASheetOfTheSet_GivesItsTitleBlockOnSave_AndIsDetachedWhenRemoved()
        {
            string local = Open(3, 0);
            SheetSetMgr.Instance.CurrentSheetSetPostedToOpen(local, false);
            var hostManager = new AcSmSheetSetMgr();
            AcSmDatabase db = hostManager.OpenDatabase(local, false);
            AcSmSheetSet sheetSet = db.GetSheetSet();
            var location = new AcSmFileReference();
            location.SetFileName(Path.GetDirectoryName(local));
            sheetSet.SetNewSheetLocation(location);
            string sheetFile = Path.Combine(Path.GetDirectoryName(local), "Sheet1.dwg");
            File.WriteAllText(sheetFile, "sheet 1");
            var layout = new AcSmAcDbLayoutReference();
            layout.SetFileName(sheetFile);

            AcSmSheet sheet = sheetSet.ImportSheet(layout);

            Assert.Equal("sheet 1", File.ReadAllText(Path.Combine(_root, "Project A", "Sheet1.dwg")));
            Assert.Contains("id=4", Props("Sheet1.dwg"));
            string sheetId = (string)sheet.GetCustomPropertyBag().GetProperty("SheetID").GetValue();
            Assert.Contains("ref." + sheetId + "=4", Props("Set.dst"));
            Assert.Equal(@"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A\Sheet1.dwg",
                sheet.GetCustomPropertyBag().GetProperty("Dms Location").GetValue());

            // on save the sheets' title blocks go back to their documents in the DMS
            var sheetDoc = AcCoreApp.DocumentManager.Add(new Document(sheetFile));
            var paper = (BlockTableRecord)((BlockTable)sheetDoc.Database.BlockTableId.GetObject(OpenMode.ForRead))[BlockTableRecord.PaperSpace].GetObject(OpenMode.ForWrite);
            var block = new BlockReference { Name = "TITLEBLOCK" };
            paper.AppendEntity(block);
            block.AppendAttribute(new AttributeReference { Tag = "TITLE", TextString = "Ground floor" });
            sheetSet.SetName("Set");
            Assert.True(SheetSetMgr.Instance.updateTBsInDatabase("Set", TBUpdateType.UpdateDMS));
            // the sheet manager's tree names a numbered sheet by its number and title
            sheet.SetName("Ground floor");
            sheet.SetNumber("A-101");
            Assert.NotEqual("", SheetSetMgr.Instance.getSheetLocation("Sheet sets\nSet\nA-101 - Ground floor"));
            Assert.Contains("description=Ground floor", Props("Sheet1.dwg"));

            sheetSet.RemoveSheet(sheet);
            Assert.DoesNotContain("ref." + sheetId, Props("Set.dst"));
            hostManager.Close(db);
        }
    }
}
