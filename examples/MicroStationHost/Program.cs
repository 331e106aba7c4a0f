// Plays MicroStation for its design-map add-in DMAddin4Ustn (071): loads the add-in as MicroStation does (its class by
// the MDL task name of its AddIn attribute, then AddIn.Load), opens the design file it is given and tells the add-in (a
// document of the data source, by its path there, e.g. Plant/pumps.dgn, is first checked out through the DMS client's
// API, as MicroStation's DMS integration opens one), then sends the key-ins given on the command line, or, with none,
// those typed at standard input (its key-in field), one a line. The stand-in reads no DGN: the host reads the design
// file's text nodes from its lines, "<element id> <text line>[|<text line>...]", into the model Default. The host's own
// key-ins: CHOOSE ELEMENT <id> (the user picks the element with the selection tool) and CHOOSE NONE. What the add-in
// answers is printed: each window it opens, with its list; the user answers its windows, a message with OK, the
// container window with the container that --container names (else the first one).
// Run under Xvfb, with LD_LIBRARY_PATH=build/native (the DMS client's stand-ins) and DMS_DATASOURCE set.
//   MicroStationHost.exe [--container <name>] <design file or its path in the data source> [key-in ...]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Application = System.Windows.Forms.Application;
using Bentley.Interop.MicroStationDGN;
using Bentley.MicroStation;
using Bentley.MicroStation.InteropServices;

namespace MicroStationHost
{
    static class Program
    {
        [DllImport("dmscli", CharSet = CharSet.Unicode, EntryPoint = "aaApi_StringsToMonikers")]
        static extern bool StringsToMonikers(int count, out int moniker, IntPtr[] paths, uint flags);
        [DllImport("dmscli", EntryPoint = "aaApi_GetDocumentGuidFromMoniker")]
        static extern unsafe Guid* GetDocumentGuidFromMoniker(IntPtr moniker);
        [DllImport("dmscli", CharSet = CharSet.Unicode, EntryPoint = "aaApi_GUIDCheckOutDocument")]
        static extern unsafe bool CheckOutDocument(ref Guid documentGuid, string workdir, char* fileName, int bufferSize);
        [DllImport("dmscli", EntryPoint = "aaApi_GUIDCheckInDocument")]
        static extern bool CheckInDocument(ref Guid documentGuid);

        static readonly Bentley.Interop.MicroStationDGN.Application s_app = new Bentley.Interop.MicroStationDGN.Application();
        static readonly HashSet<Form> s_shown = new HashSet<Form>();
        static string s_container;
        static Guid? s_document;

        [STAThread]
        static int Main(string[] args)
        {
            var arguments = args.ToList();
            int option = arguments.IndexOf("--container");
            if (option >= 0 && option + 1 < arguments.Count)
            {
                s_container = arguments[option + 1];
                arguments.RemoveRange(option, 2);
            }
            if (arguments.Count == 0)
            {
                Console.Error.WriteLine("MicroStationHost.exe [--container <name>] <design file or its path in the data source> [key-in ...]");
                return 2;
            }

            // MDL LOAD DMAddin4Ustn: the add-in's assembly and its class whose AddIn attribute names that MDL task
            Utilities.ComApp = s_app;
            Type type = Assembly.Load("DMAddin4Ustn").GetTypes().Single(t => t.GetCustomAttributes(typeof(AddInAttribute), false)
                .Cast<AddInAttribute>().Any(a => a.MdlTaskID == "DMAddin4Ustn"));
            var addIn = (AddIn)Activator.CreateInstance(type, IntPtr.Zero);
            addIn.Load(new string[0]);
            Console.WriteLine("loaded " + type.FullName);
            string file = OpenDesignFile(arguments[0]);
            if (file == null)
                return 1;
            addIn.RaiseNewDesignFile(AddIn.NewDesignFileEventArgs.When.AfterDesignFileOpen, file);

            // the user at the screen answers the windows that a key-in opens
            var user = new Timer { Interval = 100 };
            user.Tick += (sender, e) => AnswerWindows();
            user.Start();
            foreach (string keyin in arguments.Count > 1 ? arguments.Skip(1) : ReadKeyins())
            {
                Console.WriteLine("> " + keyin);
                try
                {
                    if (!addIn.Keyin(keyin) && !HostKeyin(keyin))
                        Console.WriteLine("unknown key-in " + keyin);
                }
                catch (TargetInvocationException e)
                {
                    // the add-in failed: the host reports it and goes on
                    Console.WriteLine("key-in failed: " + e.InnerException.Message);
                }
                Application.DoEvents();
                foreach (Form window in Application.OpenForms.Cast<Form>().Where(f => f.Visible && s_shown.Add(f)).ToArray())
                    Print(window);
                Console.WriteLine("ready");
            }
            user.Dispose();

            addIn.RaiseNewDesignFile(AddIn.NewDesignFileEventArgs.When.BeforeDesignFileClose, file);
            s_app.ActiveDesignFile.Close();
            Console.WriteLine("closed " + file);
            // the DMS integration checks a document it opened back in once it is closed
            if (s_document.HasValue)
            {
                Guid document = s_document.Value;
                Console.WriteLine((CheckInDocument(ref document) ? "checked in " : "cannot check in ") + arguments[0]);
            }
            return 0;
        }

        static IEnumerable<string> ReadKeyins()
        {
            string line;
            while ((line = Console.ReadLine()) != null)
                if (line.Trim() != "")
                    yield return line.Trim();
        }

        /// <summary>Opens the design file (a DMS document is checked out first) and makes its model Default active.</summary>
        static unsafe string OpenDesignFile(string name)
        {
            string local = name;
            if (!Path.IsPathRooted(name))
            {
                int moniker;
                IntPtr[] paths = { Marshal.StringToHGlobalUni(name) };
                bool found = StringsToMonikers(1, out moniker, paths, 0);
                Marshal.FreeHGlobal(paths[0]);
                Guid* guid = found ? GetDocumentGuidFromMoniker((IntPtr)moniker) : null;
                char* fileName = stackalloc char[1024];
                if (null == guid || !CheckOutDocument(ref *guid, null, fileName, 1024))
                {
                    Console.Error.WriteLine("cannot check out " + name);
                    return null;
                }
                local = new string(fileName);
                s_document = *guid;
            }
            if (!File.Exists(local))
            {
                Console.Error.WriteLine("no design file " + local);
                return null;
            }
            s_app.ActiveDesignFile = new DesignFile(local);
            ModelReference model = s_app.ActiveModelReference = s_app.ActiveDesignFile.Models.Add("Default");
            foreach (string line in File.ReadAllLines(local))
            {
                string[] parts = line.Split(new[] { ' ' }, 2);
                long id;
                if (parts.Length == 2 && long.TryParse(parts[0], out id))
                    model.AddElement(new TextNodeElement(id, parts[1].Split('|')));
            }
            Console.WriteLine("opened " + local);
            return local;
        }

        /// <summary>The host's own key-ins: the selection tool picks an element of the active model, or none.</summary>
        static bool HostKeyin(string keyin)
        {
            string[] words = keyin.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length < 2 || !string.Equals(words[0], "CHOOSE", StringComparison.OrdinalIgnoreCase))
                return false;
            ModelReference model = s_app.ActiveModelReference;
            model.UnselectAllElements();
            if (string.Equals(words[1], "NONE", StringComparison.OrdinalIgnoreCase))
                return true;
            long id;
            if (words.Length < 3 || !string.Equals(words[1], "ELEMENT", StringComparison.OrdinalIgnoreCase) || !long.TryParse(words[2], out id))
                return false;
            try
            {
                model.SelectElement(model.GetElementByID64(id), true);
                Console.WriteLine("chose element " + id);
            }
            catch (ArgumentException)
            {
                Console.WriteLine("no element " + id + " in " + model.Name);
            }
            return true;
        }

        /// <summary>The user answers the add-in's windows: picks the container, or reads a message and clicks OK.</summary>
        static void AnswerWindows()
        {
            foreach (Form window in Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.Modal && s_shown.Add(f)).ToArray())
            {
                Print(window);
                TreeView containers = window.Controls.Find("TvwContainers", true).OfType<TreeView>().FirstOrDefault();
                TreeNode choice = containers == null || containers.Nodes.Count == 0 ? null
                    : containers.Nodes[0].Nodes.Cast<TreeNode>().FirstOrDefault(n => s_container == null || n.Text == s_container);
                if (choice == null)
                {
                    window.Close();
                    continue;
                }
                containers.SelectedNode = choice;
                Console.WriteLine("  chose " + choice.Text);
                window.Controls.Find("cmdOK", true).OfType<Button>().Single().PerformClick();
            }
        }

        /// <summary>Prints a window the add-in opened: its title, a message's text, its lists.</summary>
        static void Print(Form window)
        {
            // Mono's message box keeps its text in a field of its own
            FieldInfo message = window.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            Console.WriteLine("window " + window.Text + (message == null ? "" : ": " + message.GetValue(window)));
            foreach (ListView list in All(window).OfType<ListView>())
                foreach (ListViewItem item in list.Items)
                    Console.WriteLine("  " + item.Text.Replace("\n", " | "));
            foreach (TreeView tree in All(window).OfType<TreeView>())
                Print(tree.Nodes, "  ");
        }

        static void Print(TreeNodeCollection nodes, string indent)
        {
            foreach (TreeNode node in nodes)
            {
                Console.WriteLine(indent + node.Text.Replace("\n", " | "));
                Print(node.Nodes, indent + "  ");
            }
        }

        static IEnumerable<Control> All(Control parent)
        {
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }
    }
}
