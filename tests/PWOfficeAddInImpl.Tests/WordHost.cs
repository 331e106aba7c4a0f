using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace PWOfficeAddInImpl.Tests
{
    // Word as the add-in sees it, over plain files: documents open, save (raising DocumentBeforeSave, then writing)
    // and close. Only what the add-in's Word job calls does anything.
    class WordApp : Application, Documents
    {
        public readonly List<WordDoc> Open = new List<WordDoc>();
        public string Version { get { return "16.0.4266"; } }
        public bool Visible { get; set; }
        public WdAlertLevel DisplayAlerts { get; set; }
        public string DefaultSaveFormat { get { return ""; } }
        public int BackgroundSavingStatus { get { return 0; } }
        public Documents Documents { get { return this; } }
        public Document ActiveDocument { get { return Open.Count == 0 ? null : Open[Open.Count - 1]; } }
        public Selection Selection { get { return null; } }
        public object ActiveWindow { get { return ActiveDocument; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return null; } }
        public void Quit(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument) { }
        public void Quit() { }
        public event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        public event ApplicationEvents4_WindowActivateEventHandler WindowActivate;
        event ApplicationEvents4_QuitEventHandler ApplicationEvents4_Event.Quit { add { } remove { } }

        public int Count { get { return Open.Count; } }
        public Document Add(ref object Template, ref object NewTemplate, ref object DocumentType, ref object Visible)
        {
            var doc = new WordDoc(this, "Document" + (Open.Count + 1), false);
            Open.Add(doc);
            return doc;
        }
        Document Documents.Open(ref object FileName, ref object ConfirmConversions, ref object ReadOnly, ref object AddToRecentFiles,
            ref object PasswordDocument, ref object PasswordTemplate, ref object Revert, ref object WritePasswordDocument,
            ref object WritePasswordTemplate, ref object Format, ref object Encoding, ref object Visible,
            ref object OpenAndRepair, ref object DocumentDirection, ref object NoEncodingDialog, ref object XMLTransform)
        {
            var doc = new WordDoc(this, (string)FileName, ReadOnly is bool && (bool)ReadOnly);
            Open.Add(doc);
            return doc;
        }
        public IEnumerator GetEnumerator() { return Open.ToArray().GetEnumerator(); }

        public void Save(WordDoc doc, string content)
        {
            bool saveAsUI = false, cancel = false;
            DocumentBeforeSave?.Invoke(doc, ref saveAsUI, ref cancel);
            if (cancel)
                return;
            File.WriteAllText(doc.FullName, content);
            File.SetLastWriteTime(doc.FullName, DateTime.Now.AddSeconds(2));
            doc.Saved = true;
        }
    }

    class WordDoc : Document, Window
    {
        readonly WordApp m_app;
        public WordDoc(WordApp app, string fullName, bool readOnly) { m_app = app; FullName = fullName; ReadOnly = readOnly; }
        public Application Application { get { return m_app; } }
        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public bool ReadOnly { get; private set; }
        public bool ReadOnlyRecommended { get { return false; } }
        public int SaveFormat { get { return 12; } }
        public bool Saved { get; set; }
        public Window ActiveWindow { get { return this; } }
        public InlineShapes InlineShapes { get { return null; } }
        public dynamic CustomDocumentProperties { get { return new Dictionary<object, DocumentProperty>(); } }
        public void Close(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument) { m_app.Open.Remove(this); }
        public void SaveAs2(ref object FileName, ref object FileFormat) { FullName = (string)FileName; }
        public Bookmarks Bookmarks { get { return null; } }
        public object Comments { get { return null; } }
        public Range Range(object Start = null, object End = null) { return null; }
        public void Save() { m_app.Save(this, File.ReadAllText(FullName)); }
        public void SaveAs(object fileName = null) { FullName = (string)fileName; }
        public object Selection { get { return null; } }
        public bool Visible { get; set; }
        public string Caption { get { return Name + " - Word"; } }
    }

    class AddIn : COMAddIn
    {
        public string ProgId { get { return "PWOfficeAddIn.ConnectProxy_15"; } }
        public object Object { get; set; }
        public bool Connect { get; set; }
    }
}
