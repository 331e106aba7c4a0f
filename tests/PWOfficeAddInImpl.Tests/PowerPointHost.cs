using System.Collections;
using System.Collections.Generic;
using System.IO;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace PWOfficeAddInImpl.Tests
{
    // PowerPoint as the add-in sees it, over plain files: presentations open and save (writing, then PresentationSave).
    class PowerPointApp : Application, Presentations
    {
        public readonly List<Show> Open = new List<Show>();
        public string Version { get { return "16.0.4266"; } }
        public MsoTriState Visible { get; set; }
        public Presentations Presentations { get { return this; } }
        public Presentation ActivePresentation { get { return Open.Count == 0 ? null : Open[Open.Count - 1]; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return null; } }
        public event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;
        public event EApplication_PresentationSaveEventHandler PresentationSave;
        public event EApplication_PresentationCloseEventHandler PresentationClose;

        public int Count { get { return Open.Count; } }
        Presentation Presentations.Open(string FileName, MsoTriState ReadOnly, MsoTriState Untitled, MsoTriState WithWindow)
        {
            var show = new Show { FullName = FileName, ReadOnly = ReadOnly };
            Open.Add(show);
            return show;
        }
        public IEnumerator GetEnumerator() { return Open.ToArray().GetEnumerator(); }

        public void Save(Show show, string content)
        {
            bool cancel = false;
            PresentationBeforeSave?.Invoke(show, ref cancel);
            File.WriteAllText(show.FullName, content);
            show.Saved = MsoTriState.msoTrue;
            PresentationSave?.Invoke(show);
        }
    }

    class Show : Presentation
    {
        public string FullName { get; set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public MsoTriState ReadOnly { get; set; }
        public MsoTriState Saved { get; set; }
        public void Close() { }
    }
}
