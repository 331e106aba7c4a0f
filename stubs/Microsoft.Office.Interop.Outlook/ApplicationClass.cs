// Stand-in for Outlook itself (a host program, not rebuilt): a plain application that a host or a test starts, with
// one explorer window showing the mail folder that $OUTLOOK_INBOX names (none: an empty folder). A mail there is a
// folder whose name is the mail's subject, holding its text in message.txt and its attachments as the other files.
// The host does what the user does: it selects mails (ClearSelection, AddToSelection; SelectionChange raised).
// A mail saved as a file is written as text (its subject, a blank line, its text), whatever the format asked; an
// attachment saved is its file's copy. No inspectors (no mail opened in its own window), no sending, no calendar.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Outlook
{
    [ProgId("Outlook.Application")]
    public class ApplicationClass : Application, Explorers
    {
        class NoInspectors : Inspectors
        {
            public int Count { get { return 0; } }
            public event InspectorsEvents_NewInspectorEventHandler NewInspector;
            public IEnumerator GetEnumerator() { return new object[0].GetEnumerator(); }
        }

        public readonly ExplorerWindow Explorer;

        public ApplicationClass()
        {
            string inbox = Environment.GetEnvironmentVariable("OUTLOOK_INBOX");
            Explorer = new ExplorerWindow(string.IsNullOrEmpty(inbox) ? new string[0] : Directory.GetDirectories(inbox).OrderBy(f => f));
        }

        public string Version { get { return "16.0"; } }
        public Inspectors Inspectors { get; } = new NoInspectors();
        public Explorers Explorers { get { return this; } }
        public Explorer ActiveExplorer() { return Explorer; }
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public event ApplicationEvents_11_QuitEventHandler Quit;
        public int Count { get { return 1; } }
        public event ExplorersEvents_NewExplorerEventHandler NewExplorer;
        public IEnumerator GetEnumerator() { return new[] { Explorer }.GetEnumerator(); }

        /// <summary>Outlook quits: its explorer closes, then it raises Quit.</summary>
        void _Application.Quit()
        {
            Explorer.Close();
            Quit?.Invoke();
        }
    }

    /// <summary>The explorer window: the mails of its folder and the ones selected.</summary>
    public class ExplorerWindow : ExplorerClass, Selection
    {
        readonly List<object> m_selected = new List<object>();

        internal ExplorerWindow(IEnumerable<string> mails)
        {
            Items = mails.Select(folder => new MailItemClass(folder)).ToList();
        }

        /// <summary>The mails of the folder shown.</summary>
        public readonly List<MailItemClass> Items;
        public Selection Selection { get { return this; } }
        public CommandBars CommandBars { get { return null; } }
        public event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event_Close;
        public event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;

        public void ClearSelection()
        {
            m_selected.Clear();
            SelectionChange?.Invoke();
        }

        public void AddToSelection(object Item)
        {
            m_selected.Add(Item);
            SelectionChange?.Invoke();
        }

        internal void Close() { ExplorerEvents_10_Event_Close?.Invoke(); }

        public int Count { get { return m_selected.Count; } }
        public object this[object Index] { get { return m_selected[Convert.ToInt32(Index) - 1]; } }
        public IEnumerator GetEnumerator() { return m_selected.ToArray().GetEnumerator(); }
    }

    public class MailItemClass : MailItem, Attachments
    {
        readonly List<Attachment> m_attachments;

        /// <summary>The mail that the folder holds (see the file's head).</summary>
        internal MailItemClass(string folder)
        {
            Subject = Path.GetFileName(folder);
            string message = Path.Combine(folder, "message.txt");
            Body = File.Exists(message) ? File.ReadAllText(message) : "";
            m_attachments = Directory.GetFiles(folder).Where(f => f != message).OrderBy(f => f)
                .Select(f => (Attachment)new AttachmentClass(f, Path.GetFileName(f))).ToList();
        }

        public string Subject { get; set; }
        public string Body { get; set; }
        public Attachments Attachments { get { return this; } }

        public void SaveAs(string Path, object Type)
        {
            File.WriteAllText(Path, Subject + Environment.NewLine + Environment.NewLine + Body);
        }

        public int Count { get { return m_attachments.Count; } }
        public Attachment this[object Index] { get { return m_attachments[Convert.ToInt32(Index) - 1]; } }
        public IEnumerator GetEnumerator() { return m_attachments.ToArray().GetEnumerator(); }

        /// <summary>Attaches the file (a path), under its name unless another is given.</summary>
        public Attachment Add(object Source, object Type, object Position, object DisplayName)
        {
            string file = (string)Source;
            var attachment = new AttachmentClass(file, DisplayName as string ?? Path.GetFileName(file));
            m_attachments.Add(attachment);
            return attachment;
        }
    }

    public class AttachmentClass : Attachment
    {
        readonly byte[] m_content;

        internal AttachmentClass(string file, string displayName)
        {
            m_content = File.ReadAllBytes(file);
            FileName = Path.GetFileName(file);
            DisplayName = displayName;
        }

        public string DisplayName { get; set; }
        public string FileName { get; private set; }
        public void SaveAsFile(string Path) { File.WriteAllBytes(Path, m_content); }
    }
}
