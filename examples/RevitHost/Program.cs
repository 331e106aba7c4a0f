// Plays the CAD host (Revit) for the add-in PWRevitIntegr: shows its main window (with a status bar whose Worksets
// and Editing Requests items are windows of stubs/native/user32), puts up its own application menu (New, Open, Save),
// reads the .addin manifest beside the add-in, creates its application class and calls OnStartup with the main
// window's handle, raises the session's start, then runs the steps it is asked, closes every model and shuts down.
// The host's own commands that are posted or sent to the main window run as the host's work (Save saves the active
// model; Load as Group, Save Group, Save Family and Reload Family show the host's file dialog, which takes what the
// add-in's hook puts into it, else is cancelled); the add-in's windows are answered with their default button. Each
// model the host opens holds a view, a group ("Group 1") and a family ("<model> desk").
// A step that fails is reported and the next one runs, as the host reports a command that fails.
//   RevitHost.exe [folder of the add-in] [--version=<version>] [step ...]
//   --version: the host's version (VersionNumber) the add-in sees at its start
//   a step: an ODMA id (the host's Open, the client's open dialog picking that document), save (the active model is
//   changed and saved), close (the active model), <command id>[=<ODMA id>] (the host runs the command, an add-in's
//   binding in its place, the client's dialog picking that document), menu:<id>[=<ODMA id>] (the menu sends that
//   command id to the main window (WM_COMMAND)), statusbar:<item id> (a click on that item of the status bar),
//   select:<name> (the elements of that name in the active model are selected), idle:<seconds> (the host stays idle
//   that long) or the text of one of the add-in's ribbon buttons; after a command the active model's links are
//   printed, and its path where the command saved it under another (Save As)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using ProjectWise.Integrations.Common.Utils;
using UIFrameworkServices;

namespace RevitHost
{
    public static class Host
    {
        /// <summary>The session the host runs.</summary>
        public static UIApplication UIApp { get; private set; }
        public static UIControlledApplication CtrlApp { get; private set; }

        /// <summary>The host's main window and its status bar (a window of the user32 stand-in).</summary>
        public static Form MainWindow { get; private set; }
        public static IntPtr StatusBar { get; private set; }

        /// <summary>The host's application menu: its own commands, by id.</summary>
        static readonly string[] s_appMenu = { "ID_FILE_NEW_CHOOSE_TEMPLATE", "ID_REVIT_FILE_OPEN", "ID_REVIT_FILE_SAVE" };

        /// <summary>The items of the status bar, by their dialog item id: Worksets, Editing Requests.</summary>
        static readonly int[] s_statusBarItems = { 33460, 752 };

        /// <summary>The documents (ODMA ids) that the client's dialogs pick, in turn; with none left they are cancelled.</summary>
        public static readonly Queue<string> Picks = new Queue<string>();

        /// <summary>Whether the windows the add-in shows over the main window are answered with their default button
        /// (by a timer of the thread that sets it, which shows them).</summary>
        public static bool AnswerWindows
        {
            get { return s_answerTimer != null; }
            set
            {
                s_answerTimer?.Dispose();
                s_answerTimer = value ? new Timer { Interval = 200 } : null;
                if (value)
                {
                    s_answerTimer.Tick += (sender, e) => AnswerWindow();
                    s_answerTimer.Start();
                }
            }
        }
        static Timer s_answerTimer;

        /// <summary>The windows answered: their title and text.</summary>
        public static readonly List<string> WindowsAnswered = new List<string>();

        /// <summary>Loads the add-in named by the first manifest in the folder and starts it.</summary>
        public static IExternalApplication Start(string addinFolder)
        {
            return Start(addinFolder, null);
        }

        /// <summary>Loads and starts the add-in in a host of that version (null: the host's default).</summary>
        public static IExternalApplication Start(string addinFolder, string version)
        {
            // the host's UI is WPF, which registers the pack URI scheme that add-ins name their images with
            if (!UriParser.IsKnownScheme("pack"))
                UriParser.Register(new GenericUriParser(GenericUriParserOptions.GenericAuthority), "pack", -1);
            // a failure in a window's message is reported and the session goes on (Windows Forms would end it)
            Application.ThreadException += (sender, e) => Console.WriteLine("window failed: " + e.Exception.Message);
            ShowMainWindow();
            var app = new Autodesk.Revit.ApplicationServices.Application();
            if (version != null)
            {
                app.VersionNumber = version;
                app.VersionName = "Autodesk Revit " + version;
            }
            app.DocumentOpened += (sender, e) =>
            {
                e.Document.ActiveView = NewView(e.Document);
                e.Document.Add(new Autodesk.Revit.DB.Group { Name = "Group 1" });
                e.Document.Add(new Autodesk.Revit.DB.Family { Name = e.Document.Title + " desk" });
            };
            UIApp = new UIApplication(app);
            CtrlApp = new UIControlledApplication(UIApp) { MainWindowHandle = MainWindow.Handle };
            ExternalCommandHelper.Run = id => RunExternalCommand(id);
            pwintegrator.Interop.PWIntegratorClass.ChooseDocument = (title, filter) => Picks.Count > 0 ? Picks.Dequeue() : null;
            foreach (string id in s_appMenu)
                UIFramework.RevitApplicationMenu.AppMenuContent.Items.Add(new ApplicationMenuItem { Id = id, Text = id });

            string manifest = Directory.GetFiles(addinFolder, "*.addin").First();
            XElement addin = XDocument.Load(manifest).Root.Elements("AddIn").First(a => (string)a.Attribute("Type") == "Application");
            Assembly assembly = Assembly.LoadFrom(Path.Combine(addinFolder, (string)addin.Element("Assembly")));
            var application = (IExternalApplication)assembly.CreateInstance((string)addin.Element("FullClassName"));
            Result result = application.OnStartup(CtrlApp);
            Console.WriteLine("OnStartup: " + result);
            if (result != Result.Succeeded)
                return null;
            UIApp.LoadedApplications.Add(application);
            app.RaiseApplicationInitialized();
            return application;
        }

        /// <summary>The host's main window: a menu command sent to it (WM_COMMAND) runs the host's command of that id.</summary>
        class MainForm : Form
        {
            protected override void WndProc(ref Message m)
            {
                if (Win32.WM_COMMAND == (uint)m.Msg)
                    RunMenuCommand((int)((long)m.WParam & 0xFFFF));
                else
                    base.WndProc(ref m);
            }
        }

        /// <summary>The host's own command of a menu command id.</summary>
        static void RunMenuCommand(int id)
        {
            CommandsRun.Add(id.ToString());
            Console.WriteLine("host command " + id);
            RunHostCommand(id.ToString());
        }

        /// <summary>The host's commands that take a file in their file dialog, by command name or menu id: Load as Group
        /// (its dialog's check boxes 2622, 2621, 2604: attached details, levels, grids), Save Group and Save Family (the
        /// one selected, else the first), Reload Family (the family of the file's name); Save saves the active model.</summary>
        static void RunHostCommand(string id)
        {
            var doc = UIApp.ActiveUIDocument?.Document;
            if (doc == null)
                return;
            if (id == "ID_REVIT_FILE_SAVE")
                doc.Save();
            else if (id == "ID_LOAD_GROUP")
            {
                var options = new Dictionary<int, bool> { [2622] = false, [2621] = false, [2604] = false };
                string file = ShowFileDialog(options);
                if (file == null)
                    return;
                doc.Add(new Autodesk.Revit.DB.Group { Name = Path.GetFileNameWithoutExtension(file) });
                Console.WriteLine("  group " + Path.GetFileNameWithoutExtension(file) + " loaded from " + file + " (attached details " + options[2622] + ", levels " + options[2621] + ", grids " + options[2604] + ")");
            }
            else if (id == "33696" || id == "ID_SAVE_GROUP_TO_LIBRARY" || id == "33912" || id == "ID_SAVE_FAMILY_TO_LIBRARY")
            {
                Type type = id == "33696" || id == "ID_SAVE_GROUP_TO_LIBRARY" ? typeof(Autodesk.Revit.DB.Group) : typeof(Autodesk.Revit.DB.Family);
                var element = UIApp.ActiveUIDocument.Selection.GetElementIds().Select(doc.GetElement).FirstOrDefault(type.IsInstanceOfType)
                              ?? new Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(type).FirstOrDefault();
                string file = element == null ? null : ShowFileDialog(new Dictionary<int, bool>());
                if (file == null)
                    return;
                if (element is Autodesk.Revit.DB.Family family)
                    doc.EditFamily(family).SaveAs(file);
                else
                    File.WriteAllText(file, element.Name);
                Console.WriteLine("  " + type.Name.ToLower() + " " + element.Name + " saved to " + file);
            }
            else if (id == "782")
            {
                string file = ShowFileDialog(new Dictionary<int, bool>());
                if (file == null)
                    return;
                string name = Path.GetFileNameWithoutExtension(file);
                if (!new Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(typeof(Autodesk.Revit.DB.Family)).Any(f => f.Name == name))
                    doc.Add(new Autodesk.Revit.DB.Family { Name = name });
                Console.WriteLine("  family " + name + " reloaded from " + file);
            }
        }

        /// <summary>The host's file dialog: a window of the user32 stand-in with the file name box (13006), OK and the
        /// check boxes named, shown (activated, which the add-in's hooks see). Nobody is at it here: what a hook put into
        /// it and accepted is taken (the file name, returned, and the check boxes' states), else it is cancelled (null).</summary>
        static string ShowFileDialog(Dictionary<int, bool> checkBoxes)
        {
            var texts = new Dictionary<IntPtr, string>();
            var checks = new Dictionary<IntPtr, bool>();
            bool accepted = false;
            Win32.WndProcDelegate proc = (hWnd, msg, wParam, lParam) =>
            {
                if (msg == Win32.WM_SETTEXT)
                    texts[hWnd] = System.Runtime.InteropServices.Marshal.PtrToStringUni(lParam);
                else if (msg == Win32.BM_SETCHECK)
                    checks[hWnd] = wParam != IntPtr.Zero;
                else if (msg == Win32.BM_GETCHECK)
                    return (IntPtr)(checks.TryGetValue(hWnd, out bool check) && check ? 1 : 0);
                else if (msg == Win32.WM_COMMAND && (long)wParam == Win32.IDOK)
                    accepted = true;
                return IntPtr.Zero;
            };
            IntPtr procPointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(proc);
            IntPtr dialog = Win32.NativeMethods.CreateWindowEx(0, "#32770", "", 0, 0, 0, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            Win32.SetWindowLongPtr(dialog, Win32.GWL_WNDPROC, procPointer);
            foreach (int item in new[] { FileNameItem, Win32.IDOK }.Concat(checkBoxes.Keys))
            {
                IntPtr control = Win32.NativeMethods.CreateWindowEx(0, item == FileNameItem ? "Edit" : "Button", "", Win32.WS_VISIBLE | 0x40000000, 0, 0, 0, 0, dialog, (IntPtr)item, IntPtr.Zero, IntPtr.Zero);
                Win32.SetWindowLongPtr(control, Win32.GWL_WNDPROC, procPointer);
            }
            Win32.NativeMethods.ShowWindow(dialog, 5);
            foreach (int item in checkBoxes.Keys.ToList())
                checkBoxes[item] = checks.TryGetValue(Win32.GetDlgItem(dialog, item), out bool check) && check;
            texts.TryGetValue(Win32.GetDlgItem(dialog, FileNameItem), out string file);
            Win32.NativeMethods.DestroyWindow(dialog);
            GC.KeepAlive(proc);
            if (!accepted || string.IsNullOrEmpty(file))
            {
                Console.WriteLine("  its file dialog cancelled");
                return null;
            }
            FileDialogFiles.Add(file);
            return file;
        }

        /// <summary>The files the host's file dialogs took, in order.</summary>
        public static readonly List<string> FileDialogFiles = new List<string>();

        const int FileNameItem = 13006;

        /// <summary>The menu sends a command id to the main window, as the host's menus do; then the host does the work
        /// of its own posted commands.</summary>
        public static void SendMenuCommand(int id)
        {
            Win32.SendMessage(MainWindow.Handle, Win32.WM_COMMAND, (IntPtr)id, IntPtr.Zero);
            RunPostedCommands();
        }

        /// <summary>The host stays idle for that long: its windows' messages are handled, the session is idle.</summary>
        public static void Idle(TimeSpan time)
        {
            DateTime end = DateTime.Now + time;
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                UIApp.RaiseIdling();
                System.Threading.Thread.Sleep(100);
            }
        }

        /// <summary>The main window, shown, with its status bar and the bar's items.</summary>
        static void ShowMainWindow()
        {
            MainWindow = new MainForm { Text = "Revit" };
            MainWindow.Show();
            StatusBar = Win32.NativeMethods.CreateWindowEx(0, "msctls_statusbar32", "", Win32.WS_VISIBLE | 0x40000000, 0, 0, 0, 0, MainWindow.Handle, (IntPtr)59393, IntPtr.Zero, IntPtr.Zero);
            foreach (int item in s_statusBarItems)
                Win32.NativeMethods.CreateWindowEx(0, "Static", "", Win32.WS_VISIBLE | 0x40000000, 0, 0, 0, 0, StatusBar, (IntPtr)item, IntPtr.Zero, IntPtr.Zero);
        }

        /// <summary>A window of the add-in over the main window: its title and text are printed and its default
        /// button pressed (a message box's text is in Mono's message box form).</summary>
        static void AnswerWindow()
        {
            Form window = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != MainWindow && f.Visible && f.Modal);
            if (window == null)
                return;
            object text = window.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(window);
            WindowsAnswered.Add((window.Name + " " + window.Text).Trim() + ": " + text);
            Console.WriteLine("window " + WindowsAnswered.Last() + " -> " + ((window.AcceptButton as Control)?.Text ?? "closed"));
            if (window.AcceptButton != null)
                window.AcceptButton.PerformClick();
            else
                window.Close();
        }

        /// <summary>A plan view of a document the host opened, its active view.</summary>
        static Autodesk.Revit.DB.View NewView(Autodesk.Revit.DB.Document document)
        {
            var view = new Autodesk.Revit.DB.View { Name = "Level 1" };
            document.Add(view);
            return view;
        }

        /// <summary>Runs the external command of an add-in's ribbon button (by the button's item id).</summary>
        public static Result RunExternalCommand(string commandId)
        {
            if (!Autodesk.Revit.UI.RibbonPanel.ExternalCommands.TryGetValue(commandId, out var data))
            {
                CommandHandlerService.invokeCommandHandler(commandId);
                return Result.Failed;
            }
            var command = (IExternalCommand)AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(data.ClassName)).First(t => t != null)
                .GetConstructor(Type.EmptyTypes).Invoke(null);
            string message = "";
            Result result = command.Execute(new ExternalCommandData { Application = UIApp }, ref message, new Autodesk.Revit.DB.ElementSet());
            (command as IDisposable)?.Dispose();
            Console.WriteLine("  " + data.Name + ": " + result);
            return result;
        }


        /// <summary>The add-in's ribbon button with the given text: runs its command.</summary>
        public static Result ClickButton(string text) =>
            RunExternalCommand(Autodesk.Revit.UI.RibbonPanel.ExternalCommands.First(c => c.Value.Text == text).Key);

        /// <summary>The user picks a host command (application menu or ribbon) by id: the item's handler (the
        /// add-in's where it took the item over) runs it; then the host does the work of its own posted commands.</summary>
        public static void Click(string commandId)
        {
            Autodesk.Windows.RibbonItem item = FindItem(commandId) ?? new RibbonButton { Id = commandId };
            var handler = (item as RibbonCommandItem)?.CommandHandler ?? new UIFramework.RibbonGenericHandler();
            if (handler.CanExecute(item))
                handler.Execute(item);
            RunPostedCommands();
        }

        /// <summary>The host runs a command by id (a shortcut, a posted command): an add-in's binding in its place.</summary>
        public static void RunCommand(string commandId)
        {
            Console.WriteLine("  run by " + (UIApp.RunCommand(commandId) ? "the add-in's binding" : "the host"));
            RunPostedCommands();
        }

        /// <summary>A click on an item of the status bar: its window procedure (the add-in's, where it subclassed
        /// the item) gets the button's release.</summary>
        public static void ClickStatusBar(int itemId)
        {
            IntPtr item = Win32.GetDlgItem(StatusBar, itemId);
            if (item == IntPtr.Zero)
            {
                Console.WriteLine("  no status bar item " + itemId);
                return;
            }
            Win32.CallWindowProc(Win32.GetWindowLongPtr(item, Win32.GWL_WNDPROC), item, Win32.WM_LBUTTONUP, IntPtr.Zero, IntPtr.Zero);
            RunPostedCommands();
        }

        /// <summary>The host's own commands that ran, in order.</summary>
        public static readonly System.Collections.Generic.List<string> CommandsRun = new System.Collections.Generic.List<string>();

        /// <summary>The host's own commands (RunHostCommand; the others are recorded only). Then the session is
        /// idle.</summary>
        public static void RunPostedCommands()
        {
            foreach (string id in CommandHandlerService.Invoked.ToList())
            {
                CommandHandlerService.Invoked.Remove(id);
                CommandsRun.Add(id);
                Console.WriteLine("host command " + id);
                try
                {
                    RunHostCommand(id);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("host command " + id + " failed: " + ex.Message);
                }
            }
            UIApp.RaiseIdling();
        }

        /// <summary>Closes the active model (saved when changed, unless it cannot be: then as it is); another open
        /// model becomes the active one.</summary>
        public static void CloseActive()
        {
            try
            {
                UIApp.ActiveUIDocument.Document.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("close failed: " + ex.Message + "; closed without saving");
                UIApp.ActiveUIDocument.Document.Close(false);
            }
            var next = UIApp.Application.Documents.Cast<Autodesk.Revit.DB.Document>().LastOrDefault();
            UIApp.ActiveUIDocument = next == null ? null : new UIDocument(next);
        }

        public static Autodesk.Windows.RibbonItem FindItem(string id) =>
            UIFramework.RevitApplicationMenu.AppMenuContent.Items.FirstOrDefault(i => i.Id == id)
            ?? UIFramework.RevitRibbonControl.RibbonControl.Tabs.SelectMany(t => t.Panels).Select(p => p.FindItem(id, true)).FirstOrDefault(i => i != null);

        public static void Shutdown(IExternalApplication application)
        {
            UIApp.RaiseApplicationClosing();
            application.OnShutdown(CtrlApp);
        }
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : AppDomain.CurrentDomain.BaseDirectory;
            string version = args.Skip(1).Where(a => a.StartsWith("--version=")).Select(a => a.Substring("--version=".Length)).LastOrDefault();
            IExternalApplication application = Host.Start(folder, version);
            if (application == null)
                return 1;
            Host.AnswerWindows = true;

            foreach (var tab in UIFramework.RevitRibbonControl.RibbonControl.Tabs)
                foreach (var panel in tab.Panels)
                    Console.WriteLine("ribbon " + tab.Title + " / " + panel.Source.Title + ": " + string.Join(", ", panel.Source.Items.Select(i => i.Text)));

            foreach (string step in args.Skip(1).Where(a => !a.StartsWith("--version=")))
            {
                Console.WriteLine("> " + step);
                try
                {
                    RunStep(step);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("  failed: " + ex.Message);
                }
            }

            while (Host.UIApp.ActiveUIDocument != null)
                Host.CloseActive();
            Host.Shutdown(application);
            return 0;
        }

        static void RunStep(string step)
        {
            string[] command = step.Split(new[] { '=' }, 2);
            var doc = Host.UIApp.ActiveUIDocument?.Document;
            if (step.StartsWith("::ODMA"))
            {
                Host.Picks.Enqueue(step);
                Host.Click("ID_REVIT_FILE_OPEN");
                Host.Picks.Clear();
                Console.WriteLine("active " + (Host.UIApp.ActiveUIDocument?.Document.PathName ?? "nothing"));
            }
            else if (step == "save" && doc != null)
            {
                doc.IsModified = true;
                Host.Click("ID_REVIT_FILE_SAVE");
            }
            else if (step == "close" && doc != null)
                Host.CloseActive();
            else if (step == "save" || step == "close")
                Console.WriteLine("  no model is open");
            else if (step.StartsWith("statusbar:"))
                Host.ClickStatusBar(int.Parse(step.Substring("statusbar:".Length)));
            else if (step.StartsWith("select:") && doc != null)
                Host.UIApp.ActiveUIDocument.Selection.SetElementIds(new Autodesk.Revit.DB.FilteredElementCollector(doc)
                    .Where(e => e.Name == step.Substring("select:".Length)).Select(e => e.Id).ToList());
            else if (step.StartsWith("idle:"))
                Host.Idle(TimeSpan.FromSeconds(double.Parse(step.Substring("idle:".Length))));
            else if (step.StartsWith("ID_") || step.StartsWith("menu:"))
            {
                string path = doc?.PathName;
                if (command.Length > 1)
                    Host.Picks.Enqueue(command[1]);
                if (step.StartsWith("menu:"))
                    Host.SendMenuCommand(int.Parse(command[0].Substring("menu:".Length)));
                else
                    Host.RunCommand(command[0]);
                Host.Picks.Clear();
                if (doc != null)
                    Console.WriteLine("links " + string.Join(", ", new Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(typeof(Autodesk.Revit.DB.LinkElementType)).Select(l => l.Name)));
                if (doc != null && doc.PathName != path)
                    Console.WriteLine("active " + doc.PathName);
            }
            else if (Autodesk.Revit.UI.RibbonPanel.ExternalCommands.Any(c => c.Value.Text == step))
                Host.ClickButton(step);
            else
                Console.WriteLine("  unknown step: no command or ribbon button of that name");
        }
    }
}
