/*
 * Runs the ODMA plug-in's hooks into the CAD host against a fresh copy of the example data source
 * for each test: the integration switch, drawing compare, PDF commands, drawing tabs, saving,
 * title blocks and sheet sets. The constructor copies the data source, points the DMS variables at
 * it, rebuilds the DMS ribbon tab and starts the extension by reflection, the same steps
 * CivilTests repeats in its Start. Tests open documents either through the host (Host.OpenDrawing,
 * Host.OpenSheetSet) or straight through the native client's open (Open). They then read back the
 * server copies in Project A, their .props files, drawing databases, the clipboard or captured
 * console output. Dispose terminates the extension, closes every document the client still holds
 * and clears file attributes so the root can be deleted.
 */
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
using AutoCADHost;
using Interop.ACSMCOMPONENTS24_1Lib;
using Xunit;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace ODMAManagedArx.Tests
{
    // The plug-in's jobs on the example host's data source (a project of drawings, a sheet set of two sheets and
    // data-shortcut packages), started as the CAD host starts it (its IExtensionApplication). The host's ribbon holds
    // the DMS tab of the loaded DMS menu.
    [Collection("CAD host")]
    public class DmsJobTests : IDisposable
    {
        /// <summary>
        /// A new root for each test instance, so no test sees another's check-outs or saves.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "odmads_" + Guid.NewGuid().ToString("N"));
        readonly string _workdir;
        /// <summary>
        /// Started in the constructor and terminated in Dispose, once per test.
        /// </summary>
        readonly IExtensionApplication _app;

        // the ODMA client's open, as the ARX's native part calls it before it hands the local copy to the host
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
        static extern int DocumentOpen(string odmaId, StringBuilder path, int size, int silent, ref int openMode, int type);

        /// <summary>
        /// Closes all documents the native client still holds, including those a test opened
        /// through Open and never closed.
        /// </summary>
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentsCloseAll")]
        static extern int DocumentsCloseAll();

        // a copy of the example host's data source in root, its local copies to go to root/.work
        internal static string CopyDataSource(string root)
        {
            // The example data source is deployed in a datasource folder beside the test binaries.
            string source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datasource");
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
            {
                // Cuts the source prefix and its separator off each file path, so for example
                // datasource/Project A/Plan.dwg is copied to root/Project A/Plan.dwg.
                string target = Path.Combine(root, file.Substring(source.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                // No overwrite is needed, because root is new for each test instance.
                File.Copy(file, target);
            }
            // Only the path is returned; the .work folder is not created here.
            return Path.Combine(root, ".work");
        }

        public DmsJobTests()
        {
            _workdir = CopyDataSource(_root);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", _root);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", _workdir);
            Environment.SetEnvironmentVariable("ODMA_APPDATA", _root);

            // Reuses a palette set left by an earlier test in the host process and drops any old
            // DMS_SHORT tab, so the tab holds only this test's panels.
            var ribbon = RibbonServices.RibbonPaletteSet ?? RibbonServices.CreateRibbonPaletteSet();
            foreach (var old in ribbon.RibbonControl.Tabs.Where(t => t.Name == "DMS_SHORT").ToList())
                ribbon.RibbonControl.Tabs.Remove(old);
            ribbon.RibbonControl.Tabs.Add(new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" });

            // The extension type is found by name in the plug-in assembly; true lets Activator
            // call a non-public constructor.
            _app = (IExtensionApplication)Activator.CreateInstance(typeof(PWLocaleMgr).Assembly.GetType("ODMAManagedArx.ExtApp"), true);
            _app.Initialize();
            // Lets Idle handlers the extension attached run before any test looks at the ribbon.
            AcCoreApp.RaiseIdle();
        }

        public void Dispose()
        {
            // The extension is terminated before the client's documents are closed, matching the
            // order CivilTests uses.
            _app.Terminate();
            DocumentsCloseAll();
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            // A read-only file would make the recursive Directory.Delete fail, so all attributes
            // are reset to Normal first.
            foreach (var file in Directory.GetFiles(_root, "*", SearchOption.AllDirectories))
                File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(_root, true);
        }

        /// <summary>
        /// Reads a document's .props file, one key=value entry per line, from Project A/.docs.
        /// </summary>
        string Props(string name) => File.ReadAllText(Path.Combine(_root, "Project A", ".docs", name + ".props"));

        // the text of the attribute of that tag in the drawing file's title block
        static string TitleBlock(string drawing, string tag)
        {
            // Reads the file into a side database with no default drawing and no document, so the
            // host's open documents are not affected.
            var db = new Database(false, true);
            // FileShare.ReadWrite lets it read a drawing the host may still hold open.
            db.ReadDwgFile(drawing, FileShare.ReadWrite, true, "");
            var paper = (BlockTableRecord)((BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead))[BlockTableRecord.PaperSpace].GetObject(OpenMode.ForRead);
            // Collects the attributes of every block reference in paper space; Single throws if
            // the tag is missing or appears more than once.
            return paper.Cast<ObjectId>().Select(id => id.GetObject(OpenMode.ForRead)).OfType<BlockReference>().SelectMany(b => b.AttributeCollection)
                .Select(id => (AttributeReference)id.GetObject(OpenMode.ForRead)).Single(a => a.Tag == tag).TextString;
        }

        /// <summary>
        /// Opens a document through the native client the way the ARX does, without the host. The
        /// return code must be 0, and the local copy's path is written into the 255-character
        /// buffer.
        /// </summary>
        string Open(int id, int mode)
        {
            var path = new StringBuilder(255);
            // The ODMA id is the fixed prefix followed by the document number, so id 1 becomes
            // ::ODMA\PWise\1.
            Assert.Equal(0, DocumentOpen("::ODMA\\PWise\\" + id, path, 255, 16, ref mode, 0));
            return path.ToString();
        }

        [Fact]
        public void DmsRibbon_IsPresent_AndSwitchesTheIntegrationOffAndOn()
        {
            RibbonTab tab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.Single(t => t.Name == "DMS_SHORT");
            // The switch is the first item of the integration panel, and its text shows the action
            // the next click will take.
            RibbonItem button = tab.Panels.Single(p => p.Source.UID == PWRibbon.sPW_IntegrationPanelId).Source.Items.First();
            Assert.Equal(LocalizedStrings.DisableIntegration, button.Text.Trim());

            // Each click flips DmsEnabled and the button's text; the second click restores both.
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
            // Document 1 is left open through the native client, so the provider refuses a change:
            // setting false leaves the integration enabled.
            string local = Open(1, 0);
            Assert.False(DmsOnOffProvider.Instance.CanChangeState);
            DmsOnOffProvider.Instance.DmsEnabled = false;
            Assert.True(DmsOnOffProvider.Instance.DmsEnabled);
        }

        [Fact]
        public void DrawingCompare_FromTheStartTab_PointsTheDmsDrawingsXrefsAtTheirLocalCopies()
        {
            Document plan = Host.OpenDrawing("::ODMA\\PWise\\1");
            string local = Path.Combine(_root, "Local.dwg");
            File.WriteAllText(local, "local v1");

            // Compares the DMS drawing Plan.dwg with a plain local file in the root.
            Host.CompareDialog dialog = Host.Compare(plan.Name, local);

            Assert.Equal(plan.Name, dialog.Options.FirstDrawing);
            Assert.True(dialog.Options.CompareEnabled);
            var xref = (BlockTableRecord)((BlockTable)plan.Database.BlockTableId.GetObject(OpenMode.ForRead))["Base"].GetObject(OpenMode.ForRead);
            // The drawing's Base xref now names the working copy of Base.dwg, which holds the
            // server's content.
            Assert.Equal(Path.Combine(_workdir, "d0000001", "Base.dwg"), xref.PathName);
            Assert.Equal(File.ReadAllText(Path.Combine(_root, "Project A", "Base.dwg")), File.ReadAllText(xref.PathName));
            // The xref's document was fetched without being left checked out.
            Assert.Contains("state=in", Props("Base.dwg"));
        }

        // what the host prints while it runs the action
        static string Output(Action run)
        {
            // Swaps Console.Out for a buffer and restores it in finally, so output from later
            // tests is not lost even if run throws.
            TextWriter console = Console.Out;
            var output = new StringWriter();
            Console.SetOut(output);
            try
            {
                run();
            }
            finally
            {
                Console.SetOut(console);
            }
            return output.ToString();
        }

        /// <summary>
        /// The DMS location of the Project A folder, built from the root's own folder name; for
        /// example, a root named odmads_&lt;hex&gt; gives pw:\\odmads_&lt;hex&gt;\Documents\Project
        /// A.
        /// </summary>
        string DmsFolder => @"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A";

        [Fact]
        public void CompareInformation_AndItsInsertedTable_NameTheDmsDrawingsFolderByItsDmsLocation_WhileTheCommandRuns()
        {
            Document plan = Host.OpenDrawing("::ODMA\\PWise\\1");
            string local = Path.Combine(_root, "Local.dwg");
            File.WriteAllText(local, "local v1");
            Host.Compare(plan.Name, local);

            Assert.True(Host.Run("COMPAREINFO"));
            // While COMPAREINFO runs, the copied text names the first folder by its DMS location;
            // afterwards the stored content is the local folder again.
            Assert.Contains("First folder:" + DmsFolder + "\r\n", System.Windows.Clipboard.GetText());
            Assert.Equal(Path.GetDirectoryName(plan.Name), Host.CompareInformation().FirstFolder.Content);

            Assert.True(Host.Run("COMPAREINSERTINFO"));
            var paper = (BlockTableRecord)((BlockTable)plan.Database.BlockTableId.GetObject(OpenMode.ForRead))[BlockTableRecord.PaperSpace].GetObject(OpenMode.ForRead);
            Table table = paper.Cast<ObjectId>().Select(id => id.GetObject(OpenMode.ForRead)).OfType<Table>().Single();
            // The inserted table cell holds the DMS location with each backslash doubled.
            Assert.Equal(DmsFolder.Replace(@"\", @"\\"), table.Cells[0, 1].TextString);
            // The second folder is the root, because Local.dwg was written there.
            Assert.Equal(_root, table.Cells[1, 1].TextString);
        }

        [Fact]
        public void PdfImport_BrowsesTheDmsForThePdf_WhileTheCommandRuns()
        {
            Host.OpenDrawing("::ODMA\\PWise\\1");
            // Document 7 is the PDF the browse returns; the finally block clears the selection so
            // later tests do not pick it up.
            Environment.SetEnvironmentVariable("ODMA_SELECT", "::ODMA\\PWise\\7");
            try
            {
                Assert.Contains("imported PDF " + Path.Combine(_workdir, "d0000001", "Survey.pdf"), Output(() => Host.Run("PDFIMPORT")));
                // Outside the command, the host's PDF import gets nothing from the DMS.
                Assert.Equal("", Host.ImportPdf());
            }
            finally
            {
                Environment.SetEnvironmentVariable("ODMA_SELECT", null);
            }
        }

        [Fact]
        public void UnderlayAttach_BrowsesNoFolders_AndPublish_SavesNoSheetList()
        {
            Host.OpenDrawing("::ODMA\\PWise\\1");

            Assert.Contains("(Browse disabled, path type disabled)", Output(() => Host.Run("PDFATTACH " + Path.Combine(_root, "Survey.pdf"))));
            Assert.Contains("sheet list not saved", Output(() => Host.Run("PUBLISH")));
            // Publish must not record the hideable save-sheet-list setting either.
            Assert.False(TaskDialog.HideableDialogSettingsDictionary.ContainsKey("AcPublish.SaveSheetList"));
        }

        [Fact]
        public void DrawingTabs_OfDmsDrawings_GiveTheirDmsLocation_AfterASwitch()
        {
            Document plan = Host.OpenDrawing("::ODMA\\PWise\\1");
            Host.OpenDrawing("::ODMA\\PWise\\2");
            var tab = RibbonServices.RibbonPaletteSet.DocumentSwitchControl.Tabs.Single(t => t.Doc == plan);
            // The tooltip is set to the local path first, so the change to the DMS location can be
            // seen.
            tab.Tooltip = plan.Name;

            // Switching back to Plan makes it active and rewrites its tooltip; the clipboard
            // receives the same DMS location.
            Assert.True(Host.Run("DRAWINGTAB " + plan.Name));
            Assert.Same(plan, AcCoreApp.DocumentManager.MdiActiveDocument);
            Assert.Equal(DmsFolder + @"\Plan.dwg", tab.Tooltip);
            Assert.Equal(DmsFolder + @"\Plan.dwg", System.Windows.Clipboard.GetText());
        }

        [Fact]
        public void Save_OfADmsDrawing_GivesTheServerCopyItsEditedTitleBlock_AndItsCloseSavesNothingMore()
        {
            Document plan = Host.OpenDrawing("::ODMA\\PWise\\1");
            Assert.True(Host.Run("ATTEDIT TITLE Site plan, rev B"));
            Assert.True(Host.Run("QSAVE"));
            // Shutdown closes Plan; saves=1 shows that only the QSAVE reached the server and
            // closing saved nothing more.
            Host.Shutdown(new[] { plan }, new IExtensionApplication[0]);

            Assert.Equal("Site plan, rev B", TitleBlock(Path.Combine(_root, "Project A", "Plan.dwg"), "TITLE"));
            Assert.Contains("state=in", Props("Plan.dwg"));
            Assert.Contains("saves=1", Props("Plan.dwg"));
        }

        [Fact]
        public void SheetSet_OpenedFromTheDms_TakesItsSheetsTitleBlocksFromTheDms_AndGivesThemBackOnSave()
        {
            Host.OpenDrawing("::ODMA\\PWise\\5");
            Assert.True(Host.Run("OPENSHEETSET ::ODMA\\PWise\\4"));
            string plan = Path.Combine(_workdir, "d0000001", "Plan.dwg");
            // The sheet's title block in the working copy takes the document's properties: title
            // Site plan, version 1.
            Assert.Equal("Site plan", TitleBlock(plan, "TITLE"));
            Assert.Equal("1", TitleBlock(plan, "VERSION"));

            Host.Run("ATTEDIT TITLE Ground floor plan");
            Host.Run("QSAVE");

            // The edited title goes into Sheet1's description property, while the server copy's
            // VERSION stays 1.
            Assert.Contains("description=Ground floor plan", Props("Sheet1.dwg"));
            Assert.Equal("1", TitleBlock(Path.Combine(_root, "Project A", "Sheet1.dwg"), "VERSION"));
        }

        [Fact]
        public void TitleBlocks_TakeTheDocumentsProperties()
        {
            // Opened through the client directly, then handed to the host as a document with a
            // title block built in memory.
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

            // Returns true and fills VERSION and TITLE from document 1's properties; SCALE is no
            // document property and keeps its text.
            Assert.True(updater.UpdateTitleblocks(plan, "::ODMA\\PWise\\1", TBUpdateType.UpdateDrawing));
            Assert.Equal("1", version.TextString);
            Assert.Equal("Site plan", title.TextString);
            Assert.Equal("1:50", other.TextString);

            // A drawing file that does not exist gives false.
            Assert.False(updater.UpdateTitleblocks(Path.Combine(_workdir, "none.dwg"), "::ODMA\\PWise\\1", TBUpdateType.UpdateDrawing));
        }

        [Fact]
        public void SheetSet_OpenedFromTheDms_IsManaged_AndSavedBackAndCheckedInOnClose()
        {
            AcSmDatabase db = Host.OpenSheetSet("::ODMA\\PWise\\4");
            string local = db.GetFileName();
            // Opening a sheet set from the DMS checks it out and registers it under its ODMA id.
            Assert.Contains("state=out", Props("Set.dst"));
            Assert.True(SheetSetMgr.Instance.ODMAIdIsManagedDatabase("::ODMA\\PWise\\4"));
            Assert.Equal(@"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A\Set.dst (1.0)", SheetSetMgr.Instance.getDatabaseLocationWithVersion("Set"));

            File.WriteAllText(local, "set v2");
            // Closing through the host's manager saves the local edit to the server, checks the
            // set in and drops its registration.
            new AcSmSheetSetMgr().Close(db);

            Assert.Null(SheetSetMgr.Instance.getDatabaseDescrByAcSmDatabase(db));
            Assert.Equal("set v2", File.ReadAllText(Path.Combine(_root, "Project A", "Set.dst")));
            Assert.Contains("state=in", Props("Set.dst"));
        }

        [Fact]
        public void OpenSheetSet_OfADrawing_IsRefused_AndTheServersDrawingStaysAsItWas()
        {
            string before = File.ReadAllText(Path.Combine(_root, "Project A", "Base.dwg"));

            Assert.Null(Host.OpenSheetSet("::ODMA\\PWise\\2"));

            Assert.Equal(before, File.ReadAllText(Path.Combine(_root, "Project A", "Base.dwg")));
            Assert.Contains("state=in", Props("Base.dwg"));
            Assert.False(SheetSetMgr.Instance.ODMAIdIsManagedDatabase("::ODMA\\PWise\\2"));
        }

        [Fact]
        public void SheetSet_LayoutsOfANewAndOfADmsDrawingImported_AreItsSheetsWhenOpenedAgain_AndDetachedWhenRemoved()
        {
            // The new Detail.dwg goes beside the local set file, so it counts as a new drawing,
            // while document 2 already lives in the DMS.
            AcSmDatabase db = Host.OpenSheetSet("::ODMA\\PWise\\4");
            string detail = Path.Combine(Path.GetDirectoryName(db.GetFileName()), "Detail.dwg");
            File.WriteAllText(detail, "record\t*Paper_Space\t\n");
            Host.ImportLayoutAsSheet(detail);
            Host.ImportLayoutAsSheet("::ODMA\\PWise\\2");
            // a drawing that holds only model space has no layout to import
            string model = Path.Combine(_root, "Model.dwg");
            File.WriteAllText(model, "record\t*Model_Space\t\n");
            Assert.Null(Host.ImportLayoutAsSheet(model));
            var hostManager = new AcSmSheetSetMgr();
            // Closing the set checks the new drawing in as document 8. The .docs folder grows from
            // 7 files to 8; document 2 adds no new file.
            hostManager.Close(db);

            Assert.Equal(File.ReadAllText(detail), File.ReadAllText(Path.Combine(_root, "Project A", "Detail.dwg")));
            Assert.Contains("id=8", Props("Detail.dwg"));
            Assert.Equal(8, Directory.GetFiles(Path.Combine(_root, "Project A", ".docs")).Length);
            db = Host.OpenSheetSet("::ODMA\\PWise\\4");
            IAcSmEnumComponent sheets = db.GetSheetSet().GetSheetEnumerator();
            // The first two sheets are the set's own sheets and are skipped; the next two are the
            // imported ones, and a fifth Next returns null.
            var added = new[] { sheets.Next(), sheets.Next(), sheets.Next(), sheets.Next() }.Cast<AcSmSheet>().Skip(2).ToList();
            Assert.Null(sheets.Next());
            string folder = @"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A\";
            Assert.Equal(new[] { folder + "Detail.dwg", folder + "Base.dwg" }, added.Select(a => a.GetCustomPropertyBag().GetProperty("Dms Location").GetValue()));
            string sheetId = (string)added[0].GetCustomPropertyBag().GetProperty("SheetID").GetValue();
            Assert.Contains("ref." + sheetId + "=8", Props("Set.dst"));
            // the sheet manager's tree names a numbered sheet by its number and title
            added[0].SetName("First floor");
            added[0].SetNumber("A-102");
            // Tree paths are separated by newlines: group, set name, then number and title joined
            // by " - ".
            Assert.NotEqual("", SheetSetMgr.Instance.getSheetLocation("Sheet sets\nSet\nA-102 - First floor"));

            db.GetSheetSet().RemoveSheet(added[0]);
            // Removing the sheet deletes its ref entry from the set's .props.
            Assert.DoesNotContain("ref." + sheetId, Props("Set.dst"));
            hostManager.Close(db);
        }

        [Fact]
        public void SheetSet_ExistingDmsDrawingAdded_IsASheetOfItsDocument_AlsoWhenTheSetIsOpenedAgain()
        {
            AcSmDatabase db = Host.OpenSheetSet("::ODMA\\PWise\\4");
            AcSmSheetSet sheetSet = db.GetSheetSet();
            // the user takes the sheet of Plan.dwg out of the set and adds the drawing's layout again
            IAcSmEnumComponent sheets = sheetSet.GetSheetEnumerator();
            AcSmSheet plan = sheets.Next() as AcSmSheet;
            // Walks the enumerator until it reaches the sheet whose layout file is Plan.dwg.
            while (Path.GetFileName(plan.GetLayout().GetFileName()) != "Plan.dwg")
                plan = sheets.Next() as AcSmSheet;
            sheetSet.RemoveSheet(plan);

            AcSmSheet sheet = Host.ImportLayoutAsSheet(plan.GetLayout().GetFileName());

            Assert.Equal(@"pw:\\" + Path.GetFileName(_root) + @"\Documents\Project A\Plan.dwg", sheet.GetCustomPropertyBag().GetProperty("Dms Location").GetValue());
            // The re-added sheet refers to the existing document 1, so no new document appears and
            // .docs still holds 7 files.
            Assert.Contains("ref." + sheet.GetCustomPropertyBag().GetProperty("SheetID").GetValue() + "=1", Props("Set.dst"));
            Assert.Equal(7, Directory.GetFiles(Path.Combine(_root, "Project A", ".docs")).Length);

            // opened again, its title block takes the document's properties
            var hostManager = new AcSmSheetSetMgr();
            hostManager.Close(db);
            // Edits the server's properties of Plan.dwg directly; reopening the set must carry the
            // new title into the working copy's title block.
            File.WriteAllText(Path.Combine(_root, "Project A", ".docs", "Plan.dwg.props"), Props("Plan.dwg").Replace("Site plan", "Site plan, rev C"));
            hostManager.Close(Host.OpenSheetSet("::ODMA\\PWise\\4"));
            Assert.Equal("Site plan, rev C", TitleBlock(plan.GetLayout().GetFileName(), "TITLE"));
        }
    }
}
