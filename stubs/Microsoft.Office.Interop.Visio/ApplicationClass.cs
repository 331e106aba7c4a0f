// Stand-in for Visio itself (a host program, not rebuilt): a plain application that a host or a test starts. A
// drawing is its file's text (a line a shape); the host does what the user does: Type adds a shape of its text.
// Documents open with the OpenEx flags they are given (visOpenRO: read-only); saving raises BeforeDocumentSave and
// writes the text, a save under another name raises BeforeDocumentSaveAs first, closing raises BeforeDocumentClose;
// the active document's window is activated (WindowActivated). No pages, shapes' geometry or stencils (ActivePage is
// none); Visio's own dialogs (open, save as) are not rebuilt: a command that would show one is cancelled, and a
// read-only drawing, which would need the save-as dialog, is not saved.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Visio
{
    [ProgId("Visio.Application")]
    public class ApplicationClass : Application, Documents, Windows
    {
        const int SaveAsCommand = 748;
        readonly List<DocumentClass> m_open = new List<DocumentClass>();
        DocumentClass m_active;

        public ApplicationClass()
        {
            CommandBars = new CommandBarsClass(Execute);
        }

        public string Version { get { return "16.0"; } }
        public bool Visible { get; set; }
        public short AlertResponse { get; set; }
        public Documents Documents { get { return this; } }
        public Document ActiveDocument { get { return m_active; } }
        public Page ActivePage { get { return null; } }
        public Window Window { get { return m_active; } }
        public Windows Windows { get { return this; } }
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public CommandBars CommandBars { get; private set; }

        public event EApplication_BeforeDocumentSaveEventHandler BeforeDocumentSave;
        public event EApplication_BeforeDocumentSaveAsEventHandler BeforeDocumentSaveAs;
        public event EApplication_BeforeDocumentCloseEventHandler BeforeDocumentClose;
        public event EApplication_WindowActivatedEventHandler WindowActivated;

        public short Count { get { return (short)Snapshot().Length; } }
        Document Documents.this[object Index] { get { return Item(Index); } }
        Window Windows.this[short Index] { get { return Item(Index); } }
        public IEnumerator GetEnumerator() { return Snapshot().GetEnumerator(); }

        /// <summary>The documents open, by a copy: the add-in's timer goes through them on another thread.</summary>
        DocumentClass[] Snapshot()
        {
            lock (m_open)
                return m_open.ToArray();
        }

        DocumentClass Item(object index)
        {
            DocumentClass[] open = Snapshot();
            if (index is string)
                return open.First(d => string.Equals(d.Name, (string)index, StringComparison.OrdinalIgnoreCase));
            return open[Convert.ToInt32(index) - 1];
        }

        /// <summary>Opens the drawing (read-only with visOpenRO), which becomes the active one.</summary>
        public Document OpenEx(string FileName, short Flags)
        {
            var document = new DocumentClass(this, Path.GetFullPath(FileName), (Flags & (short)VisOpenSaveArgs.visOpenRO) != 0);
            lock (m_open)
                m_open.Add(document);
            Activate(document);
            return document;
        }

        /// <summary>Visio quits: its documents close without saving.</summary>
        public void Quit()
        {
            foreach (DocumentClass document in Snapshot())
                document.Close();
        }

        /// <summary>The Save As command asks BeforeDocumentSaveAs; its dialog is not rebuilt (cancelled).</summary>
        void Execute(int id)
        {
            if (id == SaveAsCommand && m_active != null)
                BeforeDocumentSaveAs?.Invoke(m_active);
        }

        internal void Activate(DocumentClass document)
        {
            m_active = document;
            if (document != null)
                WindowActivated?.Invoke(document);
        }

        internal void BeforeSave(DocumentClass document, bool saveAs)
        {
            if (saveAs)
                BeforeDocumentSaveAs?.Invoke(document);
            BeforeDocumentSave?.Invoke(document);
        }

        internal void Close(DocumentClass document)
        {
            BeforeDocumentClose?.Invoke(document);
            lock (m_open)
                m_open.Remove(document);
            if (m_active == document)
                Activate(Snapshot().LastOrDefault());
        }
    }

    /// <summary>A drawing, with its one window.</summary>
    public class DocumentClass : Document, Window
    {
        readonly ApplicationClass m_app;
        readonly List<string> m_shapes;

        internal DocumentClass(ApplicationClass app, string fullName, bool readOnly)
        {
            m_app = app;
            FullName = fullName;
            ReadOnly = (short)(readOnly ? -1 : 0);
            Saved = Visible = true;
            m_shapes = File.ReadAllLines(fullName).ToList();
        }

        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public short ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public Pages Pages { get { return null; } }

        /// <summary>The user adds a shape of the text.</summary>
        public void Type(string text)
        {
            m_shapes.Add(text);
            Saved = false;
        }

        /// <summary>Writes the drawing to its file, after BeforeDocumentSave.</summary>
        public void Save()
        {
            m_app.BeforeSave(this, false);
            if (ReadOnly == 0)
                Write();
        }

        /// <summary>Writes the drawing to another file, which it then is.</summary>
        public short SaveAs(string FileName)
        {
            m_app.BeforeSave(this, true);
            FullName = System.IO.Path.GetFullPath(FileName);
            ReadOnly = 0;
            Write();
            return 0;
        }

        void Write()
        {
            File.WriteAllLines(FullName, m_shapes);
            Saved = true;
        }

        public void Close() { m_app.Close(this); }

        // its window
        public string Caption { get { return Name + " - Visio"; } set { } }
        public bool Visible { get; set; }
        public Document Document { get { return this; } }
        public void Activate() { m_app.Activate(this); }
    }
}
