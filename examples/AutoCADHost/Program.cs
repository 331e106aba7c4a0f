// Example host of the CAD plug-in ODMAManagedArx (111/029) and, on the host's Civil flavour, of the Civil plug-in
// CivilDataShortcut (089): does the CAD host's part. It builds its ribbon with the DMS tab of the loaded DMS menu,
// opens the drawings it is given as the host with the DMS integration opens them (a DMS document by its ODMA id,
// checked out through the DMS client's ODMA library, which hands it to the session file manager), loads the
// plug-ins, starts them (IExtensionApplication), runs the commands in one session, prints the ribbon's panels and
// the palettes, closes the drawings (checked back in) and unloads the plug-ins, and the DMS integration closes the
// documents still open in its session. Run with LD_LIBRARY_PATH=build/native (the DMS client's library stand-ins) and
// DMS_DATASOURCE set (DMS on).
// Arguments: [--civil] [commands] [drawing or ODMA id ...]. The commands (default sfm, the session file manager
// palette) are separated by ';', as in a menu macro; each is a plug-in's command, a ribbon button's id (the button
// sends its commands to the active drawing, which run in turn) or one of the host's own, with its input after a space:
//   QSAVE                          saves the active drawing
//   ATTEDIT <tag> <text>           the attributes of that tag in the active drawing's title blocks take the text
//   OPENSHEETSET <.dst or ODMA id> opens a sheet set in the host's sheet-set manager
//   COMPARE <drawing> <drawing>    the drawing compare of the start tab, on the two drawings entered in its dialog
//   IMPORTLAYOUTASSHEET <drawing or ODMA id>  the sheet-set manager imports the drawing's layout as a sheet
//   COMPAREINFO, COMPAREINSERTINFO, PDFIMPORT, PDFATTACH <file>, PUBLISH, DRAWINGTAB <drawing>: see Dialogs.cs
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.Windows;
using Interop.ACSMCOMPONENTS24_1Lib;
using ODMAManagedArx;
using SessionFileMgr;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AutoCADHost
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            var arguments = args.ToList();
            bool civil = arguments.Remove("--civil");
            string commands = arguments.Count > 0 ? arguments[0] : "sfm";
            List<IExtensionApplication> apps = Host.Start(civil);
            var opened = arguments.Skip(1).Select(d => Host.OpenDrawing(d)).Where(d => d != null).ToList();
            try
            {
                // a command that cannot run is told, as the host tells it on its command line, and the next one runs
                int failed = commands.Split(';').Select(c => c.Trim()).Where(c => c.Length > 0).Count(c => !Host.Run(c));
                Host.PrintState(civil);
                return failed == 0 ? 0 : 1;
            }
            finally
            {
                Host.Shutdown(opened, apps);
            }
        }
    }

    public static partial class Host
    {
        [StructLayout(LayoutKind.Sequential)]
        struct AADOC_ITEM
        {
            public int lProjectId;
            public int lDocumentId;
        }

        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
        static extern int DocumentOpen(string odmaId, StringBuilder path, int size, int silent, ref int openMode, int type);
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_currentDocumentSetIDW")]
        static extern void CurrentDocumentSetID(IntPtr docId, string path);
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetOdmaIdByLocalPath")]
        static extern bool GetOdmaIdByLocalPath(string path, StringBuilder odmaId);
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentSave")]
        static extern int DocumentSave(IntPtr docId, int allowSaveAs, int forceUpdateServerCopy, int showCommentDlg);
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_odmaDocumentCloseW")]
        static extern uint OdmaDocumentClose(string odmaId, int silent);
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentClose")]
        static extern uint DocumentClose(IntPtr docId);
        [DllImport("idodmacl", EntryPoint = "odmaClient_haveDocumentsToClose")]
        static extern uint HaveDocumentsToClose();
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentsCloseAll")]
        static extern uint DocumentsCloseAll();
        [DllImport("dmscli", EntryPoint = "aaApi_GetDocumentGUIDsByIds")]
        static extern bool GetDocumentGUIDsByIds(int count, AADOC_ITEM[] ids, [Out] Guid[] guids);

        const int DOCUMENTOPEN_ReadOnly = 1;
        static Type[] s_types;

        // the plug-ins' types: those the host loaded, else (a test's session) both plug-ins'
        static Type[] Types
        {
            get { return s_types ?? (s_types = new[] { typeof(SheetSetMgr).Assembly, typeof(CivilDataShortcut.DataShortcutCommands).Assembly }.SelectMany(LoadableTypes).ToArray()); }
        }

        /// <summary>Builds the ribbon, loads the plug-ins (the Civil one on the Civil flavour) and starts them.</summary>
        public static List<IExtensionApplication> Start(bool civil)
        {
            if (civil)
                AcCoreApp.SetSystemVariable("PRODUCT", "Civil 3D");

            // the host builds its ribbon from its menus, the DMS menu's tab among them
            RibbonServices.CreateRibbonPaletteSet().RibbonControl.Tabs.Add(new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" });

            var plugins = new List<Assembly> { Assembly.Load("ODMAManagedArx") };
            if (civil)
                plugins.Add(Assembly.Load("CivilDataShortcut"));
            s_types = plugins.SelectMany(p => LoadableTypes(p)).ToArray();
            var apps = s_types.Where(t => IsApplication(t))
                .Select(t => (IExtensionApplication)Activator.CreateInstance(t, true)).ToList();
            foreach (var app in apps) app.Initialize();
            Console.WriteLine("loaded " + string.Join(", ", plugins.Select(p => p.GetName().Name)) + ", started " + apps.Count + " application(s)");
            AcCoreApp.RaiseIdle();
            return apps;
        }

        // the input that each of the host's own commands needs after its name: its words, and how they are told
        static readonly Dictionary<string, KeyValuePair<int, string>> s_input = new Dictionary<string, KeyValuePair<int, string>>
        {
            { "QSAVE", new KeyValuePair<int, string>(0, "") },
            { "ATTEDIT", new KeyValuePair<int, string>(1, "<tag> <text>") },
            { "OPENSHEETSET", new KeyValuePair<int, string>(1, "<.dst or ODMA id>") },
            { "COMPARE", new KeyValuePair<int, string>(2, "<drawing> <drawing>") },
            { "IMPORTLAYOUTASSHEET", new KeyValuePair<int, string>(1, "<drawing or ODMA id>") },
            { "COMPAREINFO", new KeyValuePair<int, string>(0, "") },
            { "COMPAREINSERTINFO", new KeyValuePair<int, string>(0, "") },
            { "PDFIMPORT", new KeyValuePair<int, string>(0, "") },
            { "PDFATTACH", new KeyValuePair<int, string>(1, "<PDF file>") },
            { "PUBLISH", new KeyValuePair<int, string>(0, "") },
            { "DRAWINGTAB", new KeyValuePair<int, string>(1, "<drawing>") },
        };

        /// <summary>Runs a command: one of the host's own, a ribbon button (the commands it sends are run in turn) or a
        /// plug-in's command. False, told on the error output, when there is none of that name, the host's command
        /// lacks its input or a plug-in's command fails. A command run in a drawing is told to the drawing's command
        /// reactors as it starts and ends.</summary>
        public static bool Run(string command)
        {
            string[] words = command.Split(new[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
            string name = words[0];
            string global = name.ToUpperInvariant();
            KeyValuePair<int, string> input;
            if (s_input.TryGetValue(global, out input))
            {
                if (words.Length <= input.Key)
                {
                    Console.Error.WriteLine(name + " needs " + input.Value);
                    return false;
                }
                // the host's COMPARE runs from the start tab, in no drawing
                Document doc = global == "COMPARE" ? null : AcCoreApp.DocumentManager.MdiActiveDocument;
                if (doc != null)
                    doc.RaiseCommandWillStart(global);
                try
                {
                    RunHostCommand(global, words, command.Substring(name.Length).Trim());
                }
                finally
                {
                    if (doc != null)
                        doc.RaiseCommandEnded(global);
                }
                return true;
            }
            RibbonItem button = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.SelectMany(t => t.Panels)
                .SelectMany(p => p.Source.Items).FirstOrDefault(i => i.Id == name);
            if (button == null)
                return RunCommand(name);
            Document active = AcCoreApp.DocumentManager.MdiActiveDocument;
            int sent = active == null ? 0 : active.CommandLine.Count;
            ComponentManager.Execute(button);
            Console.WriteLine("clicked " + name);
            if (active != null)
                foreach (string line in active.CommandLine.Skip(sent).ToList())
                    RunCommand(line.Trim());
            return true;
        }

        static void RunHostCommand(string global, string[] words, string rest)
        {
            switch (global)
            {
                case "QSAVE":
                    Save();
                    break;
                case "ATTEDIT":
                    EditAttributes(words[1], words.Length > 2 ? words[2] : "");
                    break;
                case "OPENSHEETSET":
                    OpenSheetSet(rest);
                    break;
                case "COMPARE":
                    Compare(words[1], words[2]);
                    break;
                case "IMPORTLAYOUTASSHEET":
                    ImportLayoutAsSheet(rest);
                    break;
                case "COMPAREINFO":
                    CompareInformation();
                    break;
                case "COMPAREINSERTINFO":
                    InsertCompareInformation();
                    break;
                case "PDFIMPORT":
                    ImportPdf();
                    break;
                case "PDFATTACH":
                    AttachPdfUnderlay(rest);
                    break;
                case "PUBLISH":
                    Publish();
                    break;
                case "DRAWINGTAB":
                    ClickDrawingTab(rest);
                    break;
            }
        }

        // a plug-in's command; false, told on the error output, when there is none of that name or it fails (stops
        // where it needs what Mono lacks, such as a WPF window's ShowDialog)
        static bool RunCommand(string command)
        {
            MethodInfo method = Types.SelectMany(t => Members(() => t.GetMethods(BindingFlags.Public | BindingFlags.Static)))
                .FirstOrDefault(m => Members(() => m.GetCustomAttributes<CommandMethodAttribute>().ToArray())
                    .Any(a => string.Equals(a.GlobalName, command, StringComparison.OrdinalIgnoreCase)));
            if (method == null)
            {
                Console.Error.WriteLine("unknown command " + command);
                return false;
            }
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            if (doc != null)
                doc.RaiseCommandWillStart(command.ToUpperInvariant());
            try
            {
                method.Invoke(null, null);
                Console.WriteLine("ran " + command);
                return true;
            }
            catch (TargetInvocationException e)
            {
                Console.Error.WriteLine(command + " failed: " + e.InnerException.Message);
                return false;
            }
            finally
            {
                if (doc != null)
                    doc.RaiseCommandEnded(command.ToUpperInvariant());
            }
        }

        // a DMS document's local copy, opened (checked out) through the DMS client's ODMA library; null when it cannot
        static string OpenFromDms(string odmaId, ref int mode)
        {
            var path = new StringBuilder(1024);
            if (DocumentOpen(odmaId, path, path.Capacity, 16, ref mode, 0) == 0)
                return path.ToString();
            Console.Error.WriteLine("cannot open " + odmaId);
            return null;
        }

        /// <summary>The host opens a drawing; a DMS document (an ODMA id) the DMS integration first fetches and checks
        /// out, registers under the host's document handle and hands to the session file manager.</summary>
        public static Document OpenDrawing(string drawing)
        {
            string local = drawing;
            int mode = 0;
            if (drawing.StartsWith("::ODMA\\", StringComparison.Ordinal) && (local = OpenFromDms(drawing, ref mode)) == null)
                return null;
            Document doc = AcCoreApp.DocumentManager.Open(local, false);
            AcCoreApp.DocumentManager.MdiActiveDocument = doc;
            doc.Window.Handle = new IntPtr(0x1000 + AcCoreApp.DocumentManager.Count);
            CurrentDocumentSetID(doc.Window.Handle, local);

            var odmaId = new StringBuilder(255);
            var ids = new AADOC_ITEM[1];
            var guids = new Guid[1];
            int projectId;
            string folder = Path.GetFileName(Path.GetDirectoryName(local));
            if (GetOdmaIdByLocalPath(local, odmaId) && folder.StartsWith("d") && int.TryParse(folder.Substring(1), out projectId))
            {
                ids[0].lProjectId = projectId;
                ids[0].lDocumentId = int.Parse(odmaId.ToString().Substring(odmaId.ToString().LastIndexOf('\\') + 1));
                if (GetDocumentGUIDsByIds(1, ids, guids))
                {
                    var sfm = (ISessionFileMgr)SFMFactory.getSFMnet();
                    sfm.AddManagedDocument(ref guids[0], "ODMA", odmaId.ToString());
                    sfm.AddManagedDocument(ref guids[0], "ACAD", "0");
                    Console.WriteLine("opened " + local + " (" + odmaId + ", in the session file manager as " + sfm.GetDocumentFileName(ref guids[0]) + ")");
                    return doc;
                }
            }
            Console.WriteLine("opened " + local);
            return doc;
        }

        // The host saves the active drawing to its file. The DMS integration saves a DMS drawing to the DMS, and gives
        // the DMS the title blocks of the sheets of the DMS sheet sets open (through the plug-in, whose start
        // registered the title-block updater).
        static void Save()
        {
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            if (doc == null)
            {
                Console.WriteLine("no drawing to save");
                return;
            }
            doc.Database.SaveAs(doc.Name, DwgVersion.Current);
            IAcSmEnumDatabase sets = new AcSmSheetSetMgr().GetDatabaseEnumerator();
            for (AcSmDatabase set = sets.Next(); set != null; set = sets.Next())
                if (SheetSetMgr.Instance.updateTBsInDatabase(set.GetSheetSet().GetName(), TBUpdateType.UpdateDMS))
                    Console.WriteLine("title blocks of sheet set " + set.GetSheetSet().GetName() + " given to the DMS");
            Console.WriteLine("saved " + doc.Name + (DocumentSave(doc.Window.Handle, 0, 0, 0) == 0 ? " to the DMS" : ""));
        }

        // a drawing as the host has it open, else as its file holds it
        static Database Drawing(string path)
        {
            Document doc = AcCoreApp.DocumentManager.Cast<Document>().FirstOrDefault(d => string.Equals(d.Name, path, StringComparison.OrdinalIgnoreCase));
            if (doc != null || !File.Exists(path))
                return doc == null ? null : doc.Database;
            var db = new Database(false, true);
            db.ReadDwgFile(path, FileShare.ReadWrite, true, "");
            return db;
        }

        static IEnumerable<BlockTableRecord> Records(Database db)
        {
            return ((BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead)).Cast<ObjectId>().Select(id => (BlockTableRecord)id.GetObject(OpenMode.ForRead));
        }

        // the attributes of the block references in the drawing's layouts (its title blocks)
        static IEnumerable<AttributeReference> Attributes(Database db)
        {
            return Records(db).Where(r => r.IsLayout).SelectMany(r => r.Cast<ObjectId>()).Select(id => id.GetObject(OpenMode.ForRead))
                .OfType<BlockReference>().SelectMany(b => b.AttributeCollection).Select(id => (AttributeReference)id.GetObject(OpenMode.ForWrite));
        }

        static void EditAttributes(string tag, string text)
        {
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            var attributes = doc == null ? new List<AttributeReference>() : Attributes(doc.Database).Where(a => string.Equals(a.Tag, tag, StringComparison.OrdinalIgnoreCase)).ToList();
            foreach (AttributeReference attribute in attributes)
                attribute.TextString = text;
            Console.WriteLine("ATTEDIT " + tag + " = " + text + " (" + attributes.Count + " attribute(s))");
        }

        /// <summary>The host opens a sheet set in its sheet-set manager; a DMS one (an ODMA id) the DMS integration
        /// first checks out and posts to the plug-in, which takes it over as the manager opens it.</summary>
        public static AcSmDatabase OpenSheetSet(string sheetSet)
        {
            string local = sheetSet;
            int mode = 0;
            if (sheetSet.StartsWith("::ODMA\\", StringComparison.Ordinal))
            {
                if ((local = OpenFromDms(sheetSet, ref mode)) == null)
                    return null;
                SheetSetMgr.Instance.CurrentSheetSetPostedToOpen(local, mode == DOCUMENTOPEN_ReadOnly);
            }
            AcSmDatabase db;
            try
            {
                db = new AcSmSheetSetMgr().OpenDatabase(local, false);
            }
            catch (COMException e)
            {
                // the manager refuses the file; the DMS integration closes the document it opened for it again
                Console.Error.WriteLine("cannot open sheet set " + sheetSet + ": " + e.Message);
                if (local != sheetSet)
                    OdmaDocumentClose(sheetSet, 1);
                return null;
            }
            Console.WriteLine("opened sheet set " + db.GetSheetSet().GetName() + " (" + local + ")");
            IAcSmEnumComponent sheets = db.GetSheetSet().GetSheetEnumerator();
            for (var sheet = sheets.Next() as IAcSmSheet; sheet != null; sheet = sheets.Next() as IAcSmSheet)
            {
                AcSmCustomPropertyValue location = sheet.GetCustomPropertyBag().GetProperty("Dms Location");
                Database drawing = Drawing(sheet.GetLayout().GetFileName());
                Console.WriteLine("sheet " + sheet.GetNumber() + " " + sheet.GetName() + ": " + sheet.GetLayout().GetFileName() +
                                  ", Dms Location " + (location == null ? "none" : location.GetValue()) + ", title block " +
                                  (drawing == null ? "none" : string.Join(", ", Attributes(drawing).Select(a => a.Tag + "=" + a.TextString))));
            }
            return db;
        }

        /// <summary>The sheet-set manager's Import Layout as Sheet: the drawing's layout becomes a sheet of the sheet set
        /// opened last. A DMS drawing (an ODMA id) the DMS integration first fetches a copy of, and tells the plug-in
        /// which document the copy is.</summary>
        public static AcSmSheet ImportLayoutAsSheet(string drawing)
        {
            AcSmDatabase set = null;
            IAcSmEnumDatabase sets = new AcSmSheetSetMgr().GetDatabaseEnumerator();
            for (AcSmDatabase next = sets.Next(); next != null; next = sets.Next())
                set = next;
            string local = drawing;
            int mode = 2; // a reference copy
            if (set == null)
            {
                Console.Error.WriteLine("no sheet set is open");
                return null;
            }
            if (drawing.StartsWith("::ODMA\\", StringComparison.Ordinal))
            {
                if ((local = OpenFromDms(drawing, ref mode)) == null)
                    return null;
                SheetSetMgr.Instance.AddFileNameToODMAidPair(local, drawing);
            }
            Database db = Drawing(local);
            if (db == null || !((DBDictionary)db.LayoutDictionaryId.GetObject(OpenMode.ForRead)).Contains(PaperSpaceLayout))
            {
                Console.Error.WriteLine("no layout " + PaperSpaceLayout + " in " + drawing);
                return null;
            }
            var layout = new AcSmAcDbLayoutReferenceClass();
            layout.InitNew(set);
            layout.SetFileName(local);
            layout.SetName(PaperSpaceLayout);
            set.LockDb(set);
            AcSmSheet sheet = set.GetSheetSet().ImportSheet(layout);
            set.UnlockDb(set, true);
            AcSmCustomPropertyValue location = sheet.GetCustomPropertyBag().GetProperty("Dms Location");
            Console.WriteLine("sheet " + sheet.GetName() + " of " + local + " added to sheet set " + set.GetSheetSet().GetName() +
                              ", Dms Location " + (location == null ? "none" : location.GetValue()));
            return sheet;
        }

        // the paper-space layout of a drawing (a drawing of the stand-in that holds paper space has this one)
        const string PaperSpaceLayout = "Layout1";

        // The host's compare dialog, as the compare hook meets it: its two drawings' combo boxes, its options (the
        // drawings, whether the compare may run, the document list) and its warning.
        public class CompareDialog : System.Windows.Window
        {
            readonly CompareOptions mOptions = new CompareOptions();

            public CompareDialog(string firstDrawing, string secondDrawing)
            {
                var panel = new System.Windows.Controls.DockPanel();
                panel.Children.Add(new System.Windows.Controls.ComboBox { Uid = "TextBox_DWG_1", Name = "First_ComboBox", Text = firstDrawing });
                panel.Children.Add(new System.Windows.Controls.ComboBox { Uid = "TextBox_DWG_2", Name = "Second_ComboBox", Text = secondDrawing });
                Content = panel;
            }

            public CompareOptions Options { get { return mOptions; } }
            public string Warning { get; private set; }
            string WarningMsg() { return ""; }
            void UpdateWarningDisplay(string message) { Warning = message; }
        }

        public class CompareOptions
        {
            public string FirstDrawing { get; set; }
            public string SecondDrawing { get; set; }
            public bool CompareEnabled { get; set; }
            public ObservableCollection<string> DocList { get; } = new ObservableCollection<string>();
            public static bool IsValidFilePath(string path) { return File.Exists(path); }
        }

        // the host's COMPARE command: it opens the compare dialog on the two drawings, and the user compares them
        class CompareCommand : System.Windows.Input.ICommand
        {
            public string First, Second;
            public CompareDialog Dialog;
            public event EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) { return true; }
            public void Execute(object parameter)
            {
                Dialog = new CompareDialog(First, Second);
                Dialog.Show();
                Dialog.DialogResult = true;
            }
        }

        /// <summary>The drawing compare of the start tab (no drawing active): the user opens the application menu and
        /// starts COMPARE, whose dialog takes the two drawings; then the host goes back to the drawing it had active,
        /// the compared drawings kept in its system variables. The compared first drawing's xrefs are shown.</summary>
        public static CompareDialog Compare(string first, string second)
        {
            Document active = AcCoreApp.DocumentManager.MdiActiveDocument;
            AcCoreApp.DocumentManager.MdiActiveDocument = null;
            ComponentManager.ApplicationMenu.RaiseOpening();
            var command = new CompareCommand { First = first, Second = second };
            ComponentManager.Execute(new RibbonButton { Tag = "COMPARE", CommandHandler = command });
            AcCoreApp.DocumentManager.MdiActiveDocument = active;
            if (command.Dialog.Options.CompareEnabled)
            {
                AcCoreApp.SetSystemVariable("COMPAREFIRSTPATH", command.Dialog.Options.FirstDrawing);
                AcCoreApp.SetSystemVariable("COMPARESECONDPATH", command.Dialog.Options.SecondDrawing);
            }
            Console.WriteLine("compared " + command.Dialog.Options.FirstDrawing + " with " + command.Dialog.Options.SecondDrawing +
                              (command.Dialog.Options.CompareEnabled ? "" : " (compare not enabled)"));
            Database drawing = Drawing(command.Dialog.Options.FirstDrawing ?? first);
            foreach (BlockTableRecord xref in drawing == null ? new BlockTableRecord[0] : Records(drawing).Where(r => r.IsFromExternalReference))
                Console.WriteLine("xref " + xref.Name + ": " + xref.PathName);
            return command.Dialog;
        }

        /// <summary>Prints the data-shortcut project, the tables in the drawings' layouts, the ribbon's panels and the
        /// palettes.</summary>
        public static void PrintState(bool civil)
        {
            foreach (Document doc in AcCoreApp.DocumentManager)
                foreach (Table table in Records(doc.Database).Where(r => r.IsLayout).SelectMany(r => r.Cast<ObjectId>()).Select(id => id.GetObject(OpenMode.ForRead)).OfType<Table>())
                    Console.WriteLine("table " + table.Name + " in " + doc.Name + ": " + string.Join(", ",
                        Enumerable.Range(0, table.Rows.Count * table.Columns.Count).Select(i => table.Cells[i / table.Columns.Count, i % table.Columns.Count].TextString)));

            var project = CivilDataShortcut.DataShortcutCommands.CurrentProject;
            if (civil && project != null)
                Console.WriteLine("data-shortcut project " + project.Name + " in " + project.Folder + ": " +
                                  string.Join(", ", project.Shortcuts.Select(s => s.Name + " from " + s.Filename)));

            foreach (RibbonTab tab in RibbonServices.RibbonPaletteSet.RibbonControl.Tabs)
                foreach (RibbonPanel panel in tab.Panels)
                    Console.WriteLine("ribbon " + tab.Name + " / " + panel.Source.Title + (panel.IsEnabled ? "" : " (disabled)") + ": " +
                                      string.Join(", ", panel.Source.Items.Where(i => !string.IsNullOrEmpty(i.Text)).Select(i => i.Text.Trim())));
            var palettes = Types.SelectMany(t => Members(() => t.GetFields(BindingFlags.Public | BindingFlags.Static)))
                .Where(f => f.FieldType == typeof(PaletteSet)).Select(f => (PaletteSet)f.GetValue(null)).Where(p => p != null);
            foreach (PaletteSet palette in palettes)
                Console.WriteLine("palette " + palette.Name + (palette.Visible ? " shown" : " hidden") + ": " +
                                  string.Join(", ", palette.Palettes.Select(p => p.Value.GetType().Name)));
        }

        /// <summary>Closes the drawings (the DMS integration checks them back in) and unloads the plug-ins; then, as the
        /// host quits, the DMS integration closes the documents still open in its session (checked back in), such as
        /// the data-shortcut packages that the Civil plug-in opened or imported.</summary>
        public static void Shutdown(IEnumerable<Document> opened, IEnumerable<IExtensionApplication> apps)
        {
            foreach (var doc in opened)
                Console.WriteLine("closed " + doc.Name + (DocumentClose(doc.Window.Handle) == 0 ? "" : " (not checked in)"));
            foreach (var app in apps) app.Terminate();
            if (HaveDocumentsToClose() != 0)
                Console.WriteLine("closed the DMS session's other documents" + (DocumentsCloseAll() == 0 ? "" : " (not checked in)"));
        }

        static Type[] LoadableTypes(Assembly plugin)
        {
            try { return plugin.GetTypes(); }
            catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); }
        }

        // Mono has no WPF: what still needs it cannot load here, the host passes over it.
        static bool IsApplication(Type t)
        {
            try { return t.GetInterfaces().Contains(typeof(IExtensionApplication)) && !t.IsAbstract; }
            catch (Exception e) when (e is TypeLoadException || e is FileNotFoundException) { return false; }
        }

        static T[] Members<T>(Func<T[]> get)
        {
            try { return get(); }
            catch (Exception e) when (e is TypeLoadException || e is FileNotFoundException) { return new T[0]; }
        }
    }
}
