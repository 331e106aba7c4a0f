using System.Collections;
using System.Collections.Generic;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;

namespace PWOfficeAddInImpl.Tests
{
    // Outlook as the add-in sees it: one explorer window whose selection the test sets.
    class OutlookApp : Application, Explorers
    {
        class NoInspectors : Inspectors
        {
            public int Count { get { return 0; } }
            public event InspectorsEvents_NewInspectorEventHandler NewInspector;
            public IEnumerator GetEnumerator() { return new object[0].GetEnumerator(); }
        }

        public readonly Explorer1 Explorer = new Explorer1();
        public string Version { get { return "16.0.4266"; } }
        public Inspectors Inspectors { get; } = new NoInspectors();
        public Explorers Explorers { get { return this; } }
        public Explorer ActiveExplorer() { return Explorer; }
        public COMAddIns COMAddIns { get { return null; } }
        public event ApplicationEvents_11_QuitEventHandler Quit;
        public int Count { get { return 1; } }
        public event ExplorersEvents_NewExplorerEventHandler NewExplorer;
        public IEnumerator GetEnumerator() { return new[] { Explorer }.GetEnumerator(); }
    }

    class Explorer1 : ExplorerClass, Selection
    {
        public readonly List<object> Selected = new List<object>();
        public Selection Selection { get { return this; } }
        public CommandBars CommandBars { get { return null; } }
        public event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event_Close;
        public event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;
        public int Count { get { return Selected.Count; } }
        public object this[object Index] { get { return Selected[(int)Index - 1]; } }
        public IEnumerator GetEnumerator() { return Selected.GetEnumerator(); }
    }

    class Mail : MailItem, Attachments
    {
        readonly List<Attachment> m_attachments = new List<Attachment>();
        public Mail(int attachments) { for (int i = 0; i < attachments; i++) m_attachments.Add(null); }
        public Attachments Attachments { get { return this; } }
        public string Subject { get; set; }
        public void SaveAs(string Path, object Type) { }
        public int Count { get { return m_attachments.Count; } }
        public Attachment this[object Index] { get { return m_attachments[(int)Index - 1]; } }
        public Attachment Add(object Source, object Type, object Position, object DisplayName) { return null; }
        public IEnumerator GetEnumerator() { return m_attachments.GetEnumerator(); }
    }
}
