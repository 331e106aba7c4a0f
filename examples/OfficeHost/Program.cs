// Example host of the Office add-in PWOfficeAddInImpl (045) and the design-map add-in that extends it (051's
// WordConnect and ExcelConnect): does Office's part with the stand-in of the application --app names (Word, the
// default, Excel, PowerPoint, Visio, Project or Outlook: Applications.cs). It starts the application, creates the
// add-in by its ProgId (as the add-in's registered COM shim does), connects it (OnConnection, OnStartupComplete: the
// add-in loads its custom events processors from the registry), loads its ribbon (GetCustomUI, onLoad) and then does
// what the arguments say, in their order: an ODMA id is opened as the DMS client opens a document in the application
// (through the add-in's integrator); --select WHAT selects in the application (Word: that text of the active
// document; Excel: the cells of that address; Outlook: the mail of that subject); --type TEXT is what the user types
// (Word: in place of the selection; Excel: into the active cell; PowerPoint, Visio, Project: a slide, shape or task
// of the text); --pick NAME is the item the user picks in the chooser windows and drop-downs from then on, and the
// folder (::ODMA\PWise\F<id>) in the DMS client's Save As dialog (else the user cancels them); any other argument is
// a ribbon control's id, whose onAction callback (named by the add-in's ribbon XML) Office calls: for a built-in
// command that the add-in takes over (FileSave, FileClose, ...), Office then runs the command itself unless the
// callback cancelled it (Save and Close; Word's Save As, which asks the add-in first; its own dialogs, Open and Save
// As, are not rebuilt). The windows the add-in opens are printed and answered (messages with OK, a list of items with
// its items selected). Last it prints the ribbon's DMS controls and quits the application, which closes the
// documents (the add-in reports a DMS document's close to the DMS client, which checks it in), then disconnects the
// add-in. Run under Xvfb with LD_LIBRARY_PATH=build/native (the DMS client's library stand-ins) and DMS_DATASOURCE
// set (DMS on).
// Arguments: [--app NAME] (ODMA id | --select WHAT | --type TEXT | --pick NAME | control id) ...
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Extensibility;
using Microsoft.Office.Core;

namespace OfficeHost
{
    /// <summary>The add-in's entry in Office's list of COM add-ins, handed to OnConnection.</summary>
    class AddInEntry : COMAddIn
    {
        public string ProgId { get; set; }
        public object Object { get; set; }
        public bool Connect { get; set; }
    }

    /// <summary>A control of the ribbon, as Office hands it to the callbacks.</summary>
    class RibbonControl : IRibbonControl
    {
        public string Id { get; set; }
        public object Context { get; set; }
        public string Tag { get; set; }
    }

    /// <summary>The ribbon that Office hands to the onLoad callback; invalidated controls are drawn again.</summary>
    class Ribbon : IRibbonUI
    {
        public void Invalidate() { }
        public void InvalidateControl(string controlID) { }
    }

    static class Program
    {
        static OfficeApplication s_application;
        static object s_addIn;
        static readonly AddInEntry s_entry = new AddInEntry { ProgId = "PWOfficeAddIn.ConnectProxy_15", Connect = true };
        static XElement s_ui;
        static string s_pick;

        [STAThread]
        static int Main(string[] args)
        {
            var arguments = args.ToList();
            int appAt = arguments.IndexOf("--app");
            string name = appAt < 0 ? "Word" : appAt + 1 < arguments.Count ? arguments[appAt + 1] : "";
            if (appAt >= 0)
                arguments.RemoveRange(appAt, Math.Min(2, arguments.Count - appAt));

            // the application starts; the add-in's COM shim creates the add-in by its ProgId, and Office connects it
            try
            {
                s_application = OfficeApplication.Start(name, s_entry);
            }
            catch (ArgumentException e)
            {
                Console.WriteLine("--app: " + e.Message);
                return 1;
            }
            s_addIn = Microsoft.VisualBasic.Interaction.CreateObject("PWOfficeAddIn.Office15Connector");
            pwintegrator.Interop.PWIntegratorClass.ChooseDocument = (title, filter) =>
            {
                Console.WriteLine("  DMS dialog \"" + title + "\": " + (s_pick == null ? "cancelled" : "picked " + s_pick));
                return s_pick;
            };
            Array custom = new object[0];
            ((IDTExtensibility2)s_addIn).OnConnection(s_application.Application, ext_ConnectMode.ext_cm_Startup, s_entry, ref custom);
            ((IDTExtensibility2)s_addIn).OnStartupComplete(ref custom);
            s_ui = XElement.Parse(((IRibbonExtensibility)s_addIn).GetCustomUI(s_application.RibbonId));
            Call((string)s_ui.Attribute("onLoad"), new Ribbon());
            Console.WriteLine("connected to " + name + "; DMS tab: " + string.Join(", ", Tab().Elements().Select(g => (string)g.Attribute("label"))));

            var user = new Timer { Interval = 100 };
            user.Tick += (sender, e) => AnswerWindows();
            user.Start();
            for (int i = 0; i < arguments.Count; i++)
            {
                if (arguments[i].StartsWith("::ODMA", StringComparison.OrdinalIgnoreCase))
                    Open(arguments[i]);
                else if (arguments[i] == "--select" && i + 1 < arguments.Count)
                    Console.WriteLine(s_application.Select(arguments[++i]));
                else if (arguments[i] == "--type" && i + 1 < arguments.Count)
                    Type(arguments[++i]);
                else if (arguments[i] == "--pick" && i + 1 < arguments.Count)
                    s_pick = arguments[++i];
                else
                    Click(arguments[i]);
            }

            Console.WriteLine("ribbon: " + string.Join(", ", Tab().Descendants().Where(c => c.Attribute("getEnabled") != null)
                .Select(c => Id(c) + (true.Equals(Get(c, "getEnabled")) ? "" : " (disabled)"))));
            // the application quits: its documents close (the add-in's timer reports a DMS document's close to the DMS
            // client, which checks it in) while Office's message loop runs on until the client holds no local copy of
            // them (at most 10 s) and a moment more, then Office disconnects the add-in
            string[] documents = s_application.Documents.ToArray();
            Console.WriteLine("quit: " + name + " closes " + string.Join(", ", documents.Select(System.IO.Path.GetFileName)));
            s_application.Quit();
            var client = (pwintegrator.Interop.PWIntegratorClass)s_entry.Object;
            for (DateTime end = DateTime.Now.AddSeconds(10); DateTime.Now < end
                 && documents.Any(d => client.GetDocumentPathByODMAId(client.GetDocumentODMAId(d)) != null); System.Threading.Thread.Sleep(50))
                Application.DoEvents();
            for (DateTime end = DateTime.Now.AddSeconds(1); DateTime.Now < end; System.Threading.Thread.Sleep(50))
                Application.DoEvents();
            ((IDTExtensibility2)s_addIn).OnBeginShutdown(ref custom);
            try
            {
                ((IDTExtensibility2)s_addIn).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            }
            catch (ArgumentException)
            {
                // Marshal.ReleaseComObject of the application's objects: they are no COM objects here
            }
            user.Dispose();
            return 0;
        }

        static XElement Tab()
        {
            return s_ui.Descendants().First(e => e.Name.LocalName == "tab" && (string)e.Attribute("idQ") == "pw:ProjectWiseTab");
        }

        static string Id(XElement control)
        {
            return (string)control.Attribute("id") ?? (string)control.Attribute("idQ") ?? (string)control.Attribute("idMso");
        }

        /// <summary>Office calls the add-in's callback by the name its ribbon XML gives.</summary>
        static object Call(string callback, params object[] arguments)
        {
            MethodInfo method = s_addIn.GetType().GetMethods().First(m => m.Name == callback && m.GetParameters().Length == arguments.Length);
            return method.Invoke(s_addIn, arguments);
        }

        static object Get(XElement control, string callback)
        {
            return Call((string)control.Attribute(callback), new RibbonControl { Id = Id(control), Context = s_application.Context });
        }

        /// <summary>The DMS client opens the document in the application through the add-in's integrator (its DDE
        /// server).</summary>
        static void Open(string odmaId)
        {
            string before = s_application.Active;
            try
            {
                ((pwintegrator.Interop.PWIntegratorClass)s_entry.Object).OpenThroughDde(odmaId, false);
            }
            catch (ArgumentException)
            {
                // Marshal.ReleaseComObject of the application's document: no COM object here
            }
            string opened = s_application.Active;
            Console.WriteLine("open " + odmaId + ": " + (opened == "" || opened == before ? "nothing opened" : opened));
        }

        static void Type(string text)
        {
            try
            {
                s_application.Type(text);
                Console.WriteLine("typed \"" + text + "\" in " + s_application.Active);
            }
            catch (Exception e)
            {
                Console.WriteLine("type: " + e.Message);
            }
        }

        /// <summary>Office shows the ribbon's state (the add-in's drop-downs, the control's enabled state), then the user
        /// clicks the control: Office calls its onAction (for a built-in command it took over, then runs the command
        /// unless the add-in cancelled it); the marks the add-in leaves in the document and the control's supertip are
        /// printed.</summary>
        static void Click(string id)
        {
            XElement control = s_ui.Descendants().FirstOrDefault(c => Id(c) == id && c.Attribute("onAction") != null);
            if (control == null)
            {
                Console.WriteLine(id + ": no such control on the ribbon");
                return;
            }
            foreach (XElement dropDown in Tab().Descendants().Where(c => c.Attribute("getSelectedItemIndex") != null))
                Get(dropDown, "getSelectedItemIndex");
            if (control.Attribute("getEnabled") != null && !true.Equals(Get(control, "getEnabled")))
            {
                Console.WriteLine(id + ": disabled");
                return;
            }
            Console.WriteLine("click " + id);
            string marks = s_application.Marks();
            MethodInfo action = s_addIn.GetType().GetMethod((string)control.Attribute("onAction"));
            var ribbonControl = new RibbonControl { Id = id, Context = s_application.Context };
            object[] arguments = action.GetParameters().Length == 1 ? new object[] { ribbonControl } : new object[] { ribbonControl, false };
            if (control.Attribute("getItemCount") != null)
            {
                // a drop-down: the user picks the item that --pick names
                string[] items = Enumerable.Range(0, Convert.ToInt32(Get(control, "getItemCount")))
                    .Select(i => (string)Call((string)control.Attribute("getItemLabel"), ribbonControl, i)).ToArray();
                int picked = Array.IndexOf(items, s_pick);
                Console.WriteLine("  items: " + string.Join(", ", items) + (picked < 0 ? "; none picked" : "; picked " + s_pick));
                if (picked < 0)
                    return;
                arguments = new object[] { ribbonControl, s_pick, picked };
            }
            try
            {
                action.Invoke(s_addIn, arguments);
                if (control.Name.LocalName == "command" && false.Equals(arguments[1]))
                    BuiltIn(id);
            }
            catch (TargetInvocationException e)
            {
                // Office catches what an add-in's callback throws, and goes on
                Console.WriteLine("  " + id + " failed: " + e.InnerException.GetType().Name + ": " + e.InnerException.Message);
            }
            Application.DoEvents();
            if (s_application.Marks() != marks)
                Console.Write(s_application.Marks());
            if (control.Attribute("getSupertip") != null)
                Console.WriteLine("  " + id + ": " + Get(control, "getSupertip"));
        }

        /// <summary>The application's own command, which the add-in did not cancel: Save and Close of the active
        /// document, Word's Save As (the document it is then); the others show dialogs of the application's own, which
        /// are not rebuilt.</summary>
        static void BuiltIn(string id)
        {
            string active = s_application.Active;
            if (active == "")
            {
                Console.WriteLine("  " + id + ": no document is open");
                return;
            }
            if (id == "FileSave")
                s_application.Save();
            else if (id == "FileClose")
                s_application.Close();
            else if (id == "FileSaveAs" && s_application.SaveAs() is bool savedAs)
            {
                if (!savedAs)
                {
                    Console.WriteLine("  " + id + ": " + active + " not saved as (cancelled)");
                    return;
                }
                // Office's message loop runs on a moment, in which the add-in reports the document saved as (its timer)
                for (DateTime end = DateTime.Now.AddSeconds(0.5); DateTime.Now < end; System.Threading.Thread.Sleep(50))
                    Application.DoEvents();
                active += " -> " + s_application.Active;
            }
            else
            {
                Console.WriteLine("  " + id + ": the application's own dialog, not rebuilt (cancelled)");
                return;
            }
            Console.WriteLine("  " + id + ": " + active);
        }

        /// <summary>The user answers the windows the add-in opens: a chooser picks the item that --pick named, else it
        /// is cancelled; a list of items is accepted with the items it selects (its OK button); a message is read and
        /// closed.</summary>
        static void AnswerWindows()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray())
            {
                TreeView tree = Controls(form).OfType<TreeView>().FirstOrDefault();
                ListBox list = Controls(form).OfType<ListBox>().FirstOrDefault();
                if (tree == null && list != null)
                {
                    Console.WriteLine("  window \"" + form.Text + "\": " + string.Join(", ", list.SelectedItems.Cast<object>()) + " selected; OK");
                    Controls(form).OfType<Button>().First(b => b.DialogResult == DialogResult.OK).PerformClick();
                    continue;
                }
                if (tree == null)
                {
                    Console.WriteLine("  message \"" + form.Text + "\": " + string.Join(" ", form.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                        .Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(form))));
                    form.Close();
                    continue;
                }
                List<TreeNode> items = Nodes(tree.Nodes).ToList();
                TreeNode picked = items.FirstOrDefault(n => n.Text == s_pick);
                Console.WriteLine("  window \"" + form.Text + "\": " + string.Join(", ", items.Select(n => n.Text)) + (picked == null ? "; cancelled" : "; picked " + picked.Text));
                if (picked == null)
                {
                    form.Close();
                    continue;
                }
                tree.SelectedNode = picked;
                form.AcceptButton.PerformClick();
            }
        }

        static IEnumerable<Control> Controls(Control parent)
        {
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Controls(c)));
        }

        static IEnumerable<TreeNode> Nodes(TreeNodeCollection nodes)
        {
            return nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Nodes(n.Nodes)));
        }
    }
}
