// Stand-in for PowerPoint itself (a host program, not rebuilt): a plain application that a host or a test starts.
// A presentation is its file's text (a line a slide); the host does what the user does: Type adds a slide of its
// text. Saving raises PresentationBeforeSave, writes the text and raises PresentationSave; closing raises
// PresentationClose. No slides' layout, pictures or animations; PowerPoint's own dialogs (open, save as) are not
// rebuilt: a command that would show one is cancelled, and a read-only presentation, which would need the save-as
// dialog, is not saved.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ProgId("PowerPoint.Application")]
    public class ApplicationClass : Application, Presentations
    {
        readonly List<PresentationClass> m_open = new List<PresentationClass>();

        public ApplicationClass()
        {
            CommandBars = new CommandBarsClass(id => { });
        }

        public string Version { get { return "16.0"; } }
        public MsoTriState Visible { get; set; }
        public Presentations Presentations { get { return this; } }
        public Presentation ActivePresentation { get { return Snapshot().LastOrDefault(); } }
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public CommandBars CommandBars { get; private set; }

        public event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;
        public event EApplication_PresentationSaveEventHandler PresentationSave;
        public event EApplication_PresentationCloseEventHandler PresentationClose;

        public int Count { get { return Snapshot().Length; } }
        public IEnumerator GetEnumerator() { return Snapshot().GetEnumerator(); }

        PresentationClass[] Snapshot()
        {
            lock (m_open)
                return m_open.ToArray();
        }

        /// <summary>Opens the presentation, which becomes the active one.</summary>
        public Presentation Open(string FileName, MsoTriState ReadOnly, MsoTriState Untitled, MsoTriState WithWindow)
        {
            var presentation = new PresentationClass(this, Path.GetFullPath(FileName), ReadOnly == MsoTriState.msoTrue);
            lock (m_open)
                m_open.Add(presentation);
            return presentation;
        }

        /// <summary>PowerPoint quits: its presentations close without saving.</summary>
        public void Quit()
        {
            foreach (PresentationClass presentation in Snapshot())
                presentation.Close();
        }

        internal bool BeforeSave(PresentationClass presentation)
        {
            bool cancel = false;
            PresentationBeforeSave?.Invoke(presentation, ref cancel);
            return !cancel;
        }

        internal void Saved(PresentationClass presentation) { PresentationSave?.Invoke(presentation); }

        internal void Closed(PresentationClass presentation)
        {
            PresentationClose?.Invoke(presentation);
            lock (m_open)
                m_open.Remove(presentation);
        }
    }

    public class PresentationClass : Presentation
    {
        readonly ApplicationClass m_app;
        readonly List<string> m_slides;

        internal PresentationClass(ApplicationClass app, string fullName, bool readOnly)
        {
            m_app = app;
            FullName = fullName;
            ReadOnly = readOnly ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            Saved = MsoTriState.msoTrue;
            m_slides = File.ReadAllLines(fullName).ToList();
        }

        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public MsoTriState ReadOnly { get; private set; }
        public MsoTriState Saved { get; set; }

        /// <summary>The user adds a slide of the text.</summary>
        public void Type(string text)
        {
            m_slides.Add(text);
            Saved = MsoTriState.msoFalse;
        }

        /// <summary>Writes the presentation to its file between PresentationBeforeSave (which may cancel) and
        /// PresentationSave.</summary>
        public void Save()
        {
            if (!m_app.BeforeSave(this) || ReadOnly == MsoTriState.msoTrue)
                return;
            File.WriteAllLines(FullName, m_slides);
            Saved = MsoTriState.msoTrue;
            m_app.Saved(this);
        }

        public void Close() { m_app.Closed(this); }
    }
}
