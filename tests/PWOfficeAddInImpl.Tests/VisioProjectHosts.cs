using System.Collections;
using System.Collections.Generic;
using Microsoft.Office.Core;
using Visio = Microsoft.Office.Interop.Visio;
using MSProject = Microsoft.Office.Interop.MSProject;

namespace PWOfficeAddInImpl.Tests
{
    // Visio as the add-in sees it: drawings open over plain files, with the OpenEx flags they were given.
    class VisioApp : Visio.Application, Visio.Documents
    {
        public readonly List<KeyValuePair<string, short>> Opened = new List<KeyValuePair<string, short>>();
        public string Version { get { return "16.0.4266"; } }
        public bool Visible { get; set; }
        public short AlertResponse { get; set; }
        public Visio.Documents Documents { get { return this; } }
        public Visio.Document ActiveDocument { get { return null; } }
        public Visio.Page ActivePage { get { return null; } }
        public Visio.Window Window { get { return null; } }
        public Visio.Windows Windows { get { return null; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return null; } }
        public event Visio.EApplication_BeforeDocumentSaveEventHandler BeforeDocumentSave;
        public event Visio.EApplication_BeforeDocumentSaveAsEventHandler BeforeDocumentSaveAs;
        public event Visio.EApplication_BeforeDocumentCloseEventHandler BeforeDocumentClose;
        public event Visio.EApplication_WindowActivatedEventHandler WindowActivated;
        public short Count { get { return (short)Opened.Count; } }
        public Visio.Document this[object Index] { get { return null; } }
        public Visio.Document OpenEx(string FileName, short Flags)
        {
            Opened.Add(new KeyValuePair<string, short>(FileName, Flags));
            return new Drawing { FullName = FileName, ReadOnly = (short)((Flags & 2) != 0 ? -1 : 0) };
        }
        public IEnumerator GetEnumerator() { return new object[0].GetEnumerator(); }
    }

    class Drawing : Visio.Document
    {
        public string FullName { get; set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public short ReadOnly { get; set; }
        public bool Saved { get; set; }
        public Visio.Pages Pages { get { return null; } }
        public short SaveAs(string FileName) { return 0; }
        public void Close() { }
    }

    // Project as the add-in sees it: it refuses every file (FileOpenEx answers false).
    class RefusingProjectApp : MSProject.Application
    {
        public readonly List<string> Tried = new List<string>();
        public string Version { get { return "16.0.4266"; } }
        public string Caption { get; set; }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public MSProject.Projects Projects { get { return null; } }
        public MSProject.Project ActiveProject { get { return null; } }
        public MSProject.Window ActiveWindow { get { return null; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return null; } }
        public bool FileOpenEx(object Name, object ReadOnly) { Tried.Add((string)Name); return false; }
        public bool FileCloseEx(MSProject.PjSaveType Save, object NoAuto, object CheckIn) { return true; }
        public bool DocumentExport(string FileName, MSProject.PjDocExportType FileType) { return true; }
        public event MSProject._EProjectApp2_ProjectBeforeSaveEventHandler ProjectBeforeSave;
        public event MSProject._EProjectApp2_ProjectBeforeCloseEventHandler ProjectBeforeClose;
        public event MSProject._EProjectApp2_WindowActivateEventHandler WindowActivate;
        public event MSProject._EProjectApp2_ApplicationBeforeCloseEventHandler ApplicationBeforeClose;
    }
}
