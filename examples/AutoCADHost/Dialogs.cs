// More of the example CAD host (Program.cs): its commands that show a dialog, which the plug-in's hooks meet as the
// host's windows (WPF windows on the stand-ins, a Windows Forms dialog, a native file dialog), and its drawing tabs.
//   COMPAREINFO               the drawing compare's information dialog (the compared drawings' names and folders); the
//                             user copies the information
//   COMPAREINSERTINFO         the compare's information inserted into the active drawing as a table
//   PDFIMPORT                 the PDF import dialog: the user browses for the PDF (the host's file dialog) and imports it
//   PDFATTACH <file>          the attach underlay dialog for the PDF; the user attaches it
//   PUBLISH                   the active drawing published, after the host asks whether to save the sheet list
//   DRAWINGTAB <drawing>      a click on the drawing's tab (its path or file name): it becomes the active drawing;
//                             the user copies its path
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.ViewModel.DocumentSwitch;
using Autodesk.Windows;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AutoCADHost
{
    public static partial class Host
    {
        [DllImport("user32.dll")]
        static extern bool ShowWindow(IntPtr hWnd, int cmdShow);

        const int SW_SHOW = 5;

        // the two drawings of the last drawing compare, as the compare leaves them in its system variables
        static bool ComparedDrawings(out string first, out string second)
        {
            first = AcCoreApp.GetSystemVariable("COMPAREFIRSTPATH") as string;
            second = AcCoreApp.GetSystemVariable("COMPARESECONDPATH") as string;
            if (first != null && second != null)
                return true;
            Console.Error.WriteLine("no drawing compare");
            return false;
        }

        // a command that works in a drawing tells so when none is active
        static Document ActiveDrawing(string command)
        {
            Document doc = AcCoreApp.DocumentManager.MdiActiveDocument;
            if (doc == null)
                Console.Error.WriteLine(command + " needs an open drawing");
            return doc;
        }

        /// <summary>COMPAREINFO: the compare's information dialog shows the compared drawings' names and folders; the user
        /// copies the information, and closes it.</summary>
        public static CompareInfoDialog CompareInformation()
        {
            string first, second;
            if (!ComparedDrawings(out first, out second))
                return null;
            var dialog = new CompareInfoDialog(first, second);
            dialog.Show();
            dialog.Copy.Command.Execute(null);
            Console.WriteLine("compare information: " + dialog.FirstName.Text + " in " + dialog.FirstFolder.Content + ", " +
                              dialog.SecondName.Text + " in " + dialog.SecondFolder.Content + "; copied: " +
                              Clipboard.GetText().Trim().Replace("\r\n", "; "));
            dialog.Close();
            return dialog;
        }

        // The compare's information dialog: each drawing's file name and folder, and Copy, which puts them on the clipboard.
        public class CompareInfoDialog : System.Windows.Window
        {
            public CompareInfoDialog(string first, string second)
            {
                FirstName = new TextBlock { Uid = "Label_2", Text = Path.GetFileName(first) };
                FirstFolder = new Label { Uid = "Label_4", Content = Path.GetDirectoryName(first) };
                SecondName = new TextBlock { Uid = "Label_10", Text = Path.GetFileName(second) };
                SecondFolder = new Label { Uid = "Label_12", Content = Path.GetDirectoryName(second) };
                string information = "First drawing:" + FirstName.Text + "\r\nFirst folder:" + FirstFolder.Content +
                                     "\r\nSecond drawing:" + SecondName.Text + "\r\nSecond folder:" + SecondFolder.Content;
                Copy = new Button { Uid = "Button_Copy", Command = new HostCommand(delegate { Clipboard.SetText(information); }) };
                var panel = new DockPanel();
                foreach (UIElement element in new UIElement[] { FirstName, FirstFolder, SecondName, SecondFolder, Copy })
                    panel.Children.Add(element);
                Content = panel;
            }

            public TextBlock FirstName { get; private set; }
            public Label FirstFolder { get; private set; }
            public TextBlock SecondName { get; private set; }
            public Label SecondFolder { get; private set; }
            public Button Copy { get; private set; }
        }

        // a command of a host dialog's button
        class HostCommand : ICommand
        {
            readonly Action<object> _execute;
            public HostCommand(Action<object> execute) { _execute = execute; }
            public event EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) { return true; }
            public void Execute(object parameter) { _execute(parameter); }
        }

        /// <summary>COMPAREINSERTINFO: the compare's information inserted into the active drawing as a table: its
        /// anonymous table block holds the texts, the table in paper space the cells (a row for each drawing: its file
        /// name and folder).</summary>
        public static Table InsertCompareInformation()
        {
            string first, second;
            Document doc = ActiveDrawing("COMPAREINSERTINFO");
            if (doc == null || !ComparedDrawings(out first, out second))
                return null;
            var blocks = (BlockTable)doc.Database.BlockTableId.GetObject(OpenMode.ForWrite);
            var block = new BlockTableRecord { Name = "*T" + (Records(doc.Database).Count(r => r.Name.StartsWith("*T")) + 1) };
            blocks.Add(block);
            string[] texts = { Path.GetFileName(first), Path.GetDirectoryName(first), Path.GetFileName(second), Path.GetDirectoryName(second) };
            var info = new Table { Name = block.Name };
            info.SetSize(2, 2);
            for (int i = 0; i < texts.Length; i++)
            {
                block.AppendEntity(new MText { Contents = texts[i].Replace(@"\", @"\\") });
                info.Cells[i / 2, i % 2].TextString = texts[i];
            }
            ((BlockTableRecord)blocks[BlockTableRecord.PaperSpace].GetObject(OpenMode.ForWrite)).AppendEntity(info);
            Console.WriteLine("inserted compare information table " + info.Name + " into " + doc.Name);
            return info;
        }

        /// <summary>PDFIMPORT: the PDF import dialog; the user clicks its Browse button, which opens the host's file dialog
        /// for the PDF, then OK: the PDF picked is imported into the active drawing.</summary>
        public static string ImportPdf()
        {
            Document doc = ActiveDrawing("PDFIMPORT");
            if (doc == null)
                return null;
            var dialog = new PdfImportDialog(Path.GetDirectoryName(doc.Name));
            dialog.Show();
            var click = new MouseButtonEventArgs(Mouse.PrimaryDevice, 0, MouseButton.Left) { RoutedEvent = UIElement.PreviewMouseLeftButtonDownEvent };
            dialog.Browse.RaiseEvent(click);
            if (!click.Handled)
                dialog.Browse.Command.Execute(null);
            string pdf = dialog.FileName.Text;
            dialog.DialogResult = pdf.Length > 0;
            Console.WriteLine(pdf.Length > 0 ? "imported PDF " + pdf + " into " + doc.Name : "PDF import cancelled: no file");
            return pdf;
        }

        // The PDF import dialog: the PDF's name, and the Browse button that picks it in the host's file dialog.
        public class PdfImportDialog : System.Windows.Window
        {
            public PdfImportDialog(string folder)
            {
                FileName = new TextBlock { Uid = "MainTop_Filename", Text = "" };
                Browse = new Button { Uid = "MainTop_FilenameBrowseButton" };
                Browse.Command = new HostCommand(delegate { FileName.Text = FileDialog.Show("Select PDF File", folder) ?? FileName.Text; });
                var panel = new DockPanel();
                panel.Children.Add(FileName);
                panel.Children.Add(Browse);
                Content = panel;
            }

            public TextBlock FileName { get; private set; }
            public Button Browse { get; private set; }
        }

        // The host's file dialog: a native dialog (#32770) and its file name combo box (13006). OK with a folder's name
        // goes to that folder, with a file's picks the file; Cancel closes it. With no user here, the dialog that nothing
        // answers as it shows is cancelled.
        static class FileDialog
        {
            delegate IntPtr WndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

            [DllImport("user32.dll", CharSet = CharSet.Unicode)]
            static extern IntPtr CreateWindowExW(int exStyle, string className, string windowName, int style, int x, int y,
                int width, int height, IntPtr parent, IntPtr menu, IntPtr instance, IntPtr param);
            [DllImport("user32.dll")]
            static extern bool DestroyWindow(IntPtr hWnd);
            [DllImport("user32.dll", CharSet = CharSet.Unicode)]
            static extern int GetWindowTextW(IntPtr hWnd, StringBuilder text, int maxCount);
            [DllImport("user32.dll")]
            static extern IntPtr SetWindowLongPtr(IntPtr hWnd, int index, IntPtr value);

            const int WS_CHILD = 0x40000000, WM_COMMAND = 0x0111, IDOK = 1, IDCANCEL = 2, GWL_WNDPROC = -4, FileNameCombo = 13006;

            public static string Show(string title, string folder)
            {
                string picked = null;
                bool answered = false;
                IntPtr dialog = CreateWindowExW(0, "#32770", title, 0, 0, 0, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
                IntPtr combo = CreateWindowExW(0, "ComboBox", "", WS_CHILD, 0, 0, 0, 0, dialog, new IntPtr(FileNameCombo), IntPtr.Zero, IntPtr.Zero);
                WndProc proc = delegate(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
                {
                    if (msg == WM_COMMAND && wParam.ToInt32() == IDCANCEL)
                        answered = true;
                    if (msg != WM_COMMAND || wParam.ToInt32() != IDOK)
                        return IntPtr.Zero;
                    var text = new StringBuilder(1024);
                    GetWindowTextW(combo, text, text.Capacity);
                    string path = Path.Combine(folder, text.ToString().Trim('"').TrimEnd('\\'));
                    if (Directory.Exists(path))
                        folder = path;
                    else
                    {
                        picked = path;
                        answered = true;
                    }
                    return IntPtr.Zero;
                };
                SetWindowLongPtr(dialog, GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(proc));
                ShowWindow(dialog, SW_SHOW);
                DestroyWindow(dialog);
                GC.KeepAlive(proc);
                return answered ? picked : null;
            }
        }

        /// <summary>PDFATTACH: the attach underlay dialog (Windows Forms) for the PDF, which Windows activates as the host
        /// shows it; the user attaches the PDF to the active drawing.</summary>
        public static System.Windows.Forms.Form AttachPdfUnderlay(string pdf)
        {
            Document doc = ActiveDrawing("PDFATTACH");
            if (doc == null)
                return null;
            var dialog = new System.Windows.Forms.Form { Name = "AttachUnderlayDialog", Text = "Attach PDF Underlay" };
            var nameAndBrowse = new System.Windows.Forms.Panel { Name = "panelNameandBrowse" };
            nameAndBrowse.Controls.Add(new System.Windows.Forms.TextBox { Name = "textBoxName", Text = pdf });
            nameAndBrowse.Controls.Add(new System.Windows.Forms.Button { Name = "buttonBrowse", Text = "Browse..." });
            var pathType = new System.Windows.Forms.GroupBox { Name = "groupBoxPathType" };
            pathType.Controls.Add(new System.Windows.Forms.ComboBox { Name = "comboBoxPathType" });
            var insertionInfo = new System.Windows.Forms.Panel { Name = "panelInsertionInfo" };
            insertionInfo.Controls.Add(pathType);
            dialog.Controls.Add(nameAndBrowse);
            dialog.Controls.Add(insertionInfo);
            ShowWindow(dialog.Handle, SW_SHOW);
            Console.WriteLine("attached PDF underlay " + pdf + " to " + doc.Name + " (Browse " + (nameAndBrowse.Controls[1].Enabled ? "enabled" : "disabled") +
                              ", path type " + (pathType.Controls[0].Enabled ? "enabled" : "disabled") + ")");
            dialog.Dispose();
            return dialog;
        }

        /// <summary>PUBLISH: the active drawing is published; first the host asks whether to save the sheet list, a task
        /// dialog that its hideable setting answers (7: No) where there is one, else the user, who takes its default (Yes).</summary>
        public static bool Publish()
        {
            Document doc = ActiveDrawing("PUBLISH");
            if (doc == null)
                return false;
            HideableDialogSettings setting;
            bool save = !TaskDialog.HideableDialogSettingsDictionary.TryGetValue("AcPublish.SaveSheetList", out setting) || setting.Result == 6;
            Console.WriteLine("published " + doc.Name + "; sheet list " + (save ? "saved" : "not saved") +
                              (setting == null ? " (the user's answer)" : " (answered " + setting.Result + " by its setting)"));
            return save;
        }

        /// <summary>DRAWINGTAB: a click on the open drawing's tab makes it the active drawing; the user copies its full
        /// path from the tab's menu. The tab's tooltip and the copied path are shown.</summary>
        public static DrawingWindowData ClickDrawingTab(string fileName)
        {
            DrawingWindowData tab = RibbonServices.RibbonPaletteSet.DocumentSwitchControl.Tabs.LastOrDefault(t =>
                string.Equals(t.Doc.Name, fileName, StringComparison.OrdinalIgnoreCase) || string.Equals(Path.GetFileName(t.Doc.Name), fileName, StringComparison.OrdinalIgnoreCase));
            if (tab == null)
            {
                Console.Error.WriteLine("no drawing tab " + fileName);
                return null;
            }
            AcCoreApp.DocumentManager.MdiActiveDocument = tab.Doc;
            tab.CopyFullFilePathCommand.Execute(null);
            Console.WriteLine("drawing tab " + fileName + " active, tooltip " + tab.Tooltip + ", path copied: " + Clipboard.GetText());
            return tab;
        }
    }
}
