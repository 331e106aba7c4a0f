// Example host of the Office add-in PWOfficeAddInImpl (045) and the design-map add-in that extends it (051's
// WordConnect): does Office's part with the Word stand-in (stubs/Microsoft.Office.Interop.Word). It starts Word,
// creates the add-in by its ProgId (as the add-in's registered COM shim does), connects it (OnConnection,
// OnStartupComplete: the add-in loads its custom events processors from the registry), loads its ribbon (GetCustomUI,
// onLoad) and then does what the arguments say, in their order: an ODMA id is opened as the DMS client opens a
// document in Word (through the add-in's integrator); --select TEXT selects that text in the active document;
// --pick NAME is the item the user picks in the chooser windows and drop-downs from then on (else the user cancels
// them); any other argument is a ribbon control's id, whose onAction callback (named by the add-in's ribbon XML)
// Office calls. The windows the add-in opens are printed and answered (messages with OK). Last it prints the ribbon's
// DMS controls and quits Word, which closes the documents (the add-in reports a DMS document's close to the DMS
// client, which checks it in), then disconnects the add-in. Run under Xvfb with
// LD_LIBRARY_PATH=build/native (the DMS client's library stand-ins) and DMS_DATASOURCE set (DMS on).
// Arguments: [--progid PROGID] (ODMA id | --select TEXT | --pick NAME | control id) ...
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Extensibility;
using Microsoft.Office.Core;
using Word = Microsoft.Office.Interop.Word;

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
        static Word.Application s_word;
        static object s_addIn;
        static readonly AddInEntry s_entry = new AddInEntry { ProgId = "PWOfficeAddIn.ConnectProxy_15", Connect = true };
        static XElement s_ui;
        static string s_pick;

        [STAThread]
        static int Main(string[] args)
        {
            var arguments = args.ToList();
            int progIdAt = arguments.IndexOf("--progid");
            string progId = progIdAt < 0 ? "PWOfficeAddIn.Office15Connector" : arguments[progIdAt + 1];
            if (progIdAt >= 0)
                arguments.RemoveRange(progIdAt, 2);

            // Word starts; the add-in's COM shim creates the add-in by its ProgId, and Office connects it
            s_word = (Word.Application)Microsoft.VisualBasic.Interaction.CreateObject("Word.Application");
            s_word.Visible = true;
            s_addIn = Microsoft.VisualBasic.Interaction.CreateObject(progId);
            Array custom = new object[0];
            ((IDTExtensibility2)s_addIn).OnConnection(s_word, ext_ConnectMode.ext_cm_Startup, s_entry, ref custom);
            ((IDTExtensibility2)s_addIn).OnStartupComplete(ref custom);
            s_ui = XElement.Parse(((IRibbonExtensibility)s_addIn).GetCustomUI("Microsoft.Word.Document"));
            Call((string)s_ui.Attribute("onLoad"), new Ribbon());
            Console.WriteLine("connected " + progId + "; DMS tab: " + string.Join(", ", Tab().Elements().Select(g => (string)g.Attribute("label"))));

            var user = new Timer { Interval = 100 };
            user.Tick += (sender, e) => AnswerWindows();
            user.Start();
            for (int i = 0; i < arguments.Count; i++)
            {
                if (arguments[i].StartsWith("::ODMA", StringComparison.OrdinalIgnoreCase))
                    Open(arguments[i]);
                else if (arguments[i] == "--select" && i + 1 < arguments.Count)
                    Select(arguments[++i]);
                else if (arguments[i] == "--pick" && i + 1 < arguments.Count)
                    s_pick = arguments[++i];
                else
                    Click(arguments[i]);
            }

            Console.WriteLine("ribbon: " + string.Join(", ", Tab().Descendants().Where(c => c.Attribute("getEnabled") != null)
                .Select(c => Id(c) + (true.Equals(Get(c, "getEnabled")) ? "" : " (disabled)"))));
            // Word quits: its documents close (the add-in reports a DMS document's close to the DMS client, which
            // checks it in), then Office disconnects the add-in
            Console.WriteLine("quit: Word closes " + string.Join(", ", s_word.Documents.Cast<Word.Document>().Select(d => d.Name)));
            ((Word._Application)s_word).Quit();
            ((IDTExtensibility2)s_addIn).OnBeginShutdown(ref custom);
            try
            {
                ((IDTExtensibility2)s_addIn).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            }
            catch (ArgumentException)
            {
                // Marshal.ReleaseComObject of Word's objects: they are no COM objects here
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
            return Call((string)control.Attribute(callback), new RibbonControl { Id = Id(control) });
        }

        /// <summary>The DMS client opens the document in Word through the add-in's integrator (its DDE server).</summary>
        static void Open(string odmaId)
        {
            Word.Document before = s_word.ActiveDocument;
            try
            {
                ((pwintegrator.Interop.PWIntegratorClass)s_entry.Object).OpenThroughDde(odmaId, false);
            }
            catch (ArgumentException)
            {
                // Marshal.ReleaseComObject of Word's document: no COM object here
            }
            Word.Document doc = s_word.ActiveDocument;
            Console.WriteLine("open " + odmaId + ": " + (doc == null || doc == before ? "nothing opened" : doc.FullName + (doc.ReadOnly ? " (read-only)" : "")));
        }

        /// <summary>The user selects the first place of the text in the active document.</summary>
        static void Select(string text)
        {
            Word.Document doc = s_word.ActiveDocument;
            int at = doc == null ? -1 : doc.Range().Text.IndexOf(text, StringComparison.Ordinal);
            if (at < 0)
            {
                Console.WriteLine("select: \"" + text + "\" is not in the document");
                return;
            }
            doc.Range(at, at + text.Length).Select();
            Console.WriteLine("selected \"" + text + "\"");
        }

        /// <summary>Office shows the ribbon's state (the add-in's drop-downs, the control's enabled state), then the user
        /// clicks the control: Office calls its onAction; the marks the add-in leaves in the document and the control's
        /// supertip are printed.</summary>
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
            string marks = Marks();
            MethodInfo action = s_addIn.GetType().GetMethod((string)control.Attribute("onAction"));
            var ribbonControl = new RibbonControl { Id = id };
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
            }
            catch (TargetInvocationException e)
            {
                // Office catches what an add-in's callback throws, and goes on
                Console.WriteLine("  " + id + " failed: " + e.InnerException.GetType().Name + ": " + e.InnerException.Message);
            }
            Application.DoEvents();
            if (Marks() != marks)
                Console.Write(Marks());
            if (control.Attribute("getSupertip") != null)
                Console.WriteLine("  " + id + ": " + Get(control, "getSupertip"));
        }

        /// <summary>The bookmarks and comments of the active document.</summary>
        static string Marks()
        {
            Word.Document doc = s_word.ActiveDocument;
            if (doc == null)
                return "";
            var marks = new System.Text.StringBuilder();
            foreach (Word.Bookmark bookmark in doc.Bookmarks)
                marks.AppendLine("  bookmark " + bookmark.Name + ": \"" + bookmark.Range.Text + "\"");
            foreach (Word.Comment comment in (System.Collections.IEnumerable)doc.Comments)
                marks.AppendLine("  comment " + comment.Range.Text + " by " + comment.Author);
            return marks.ToString();
        }

        /// <summary>The user answers the windows the add-in opens: a chooser picks the item that --pick named, else it
        /// is cancelled; a message is read and closed.</summary>
        static void AnswerWindows()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray())
            {
                TreeView tree = Controls(form).OfType<TreeView>().FirstOrDefault();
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
