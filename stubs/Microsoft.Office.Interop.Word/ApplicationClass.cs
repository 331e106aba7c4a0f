// Stand-in for Word itself (a host program, not rebuilt): a plain application that a host or a test starts. It
// registers itself as the running "Word.Application" (stubs/RunningObjectTable), opens documents as plain text
// (paragraphs end with "\r", as in Word's text) and saves them back as text, raising DocumentBeforeSave first (its
// Save As command, which the host runs, raises it with the dialog to show; the dialog is not rebuilt). While a
// document is open it keeps its window (a top-level window of the user32 stand-in's table, titled by its caption, so
// that add-ins find it as they find Word's), selection, bookmarks and comments; ranges stay on their text as it is
// edited.
// A range's Copy puts its text on the clipboard as RTF and as plain text. The host does what the user does: a
// range's Select makes the selection. Tables, lists, fields and formatting are not rebuilt (Rows, Cells, ListFormat,
// Find and Hyperlinks are null) and bookmarks and comments are not written to the file.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    [ProgId("Word.Application")]
    public class ApplicationClass : Application
    {
        readonly DocumentsClass m_documents;
        DocumentClass m_active;

        /// <summary>Word starts: it is the running "Word.Application" until it quits.</summary>
        public ApplicationClass()
        {
            m_documents = new DocumentsClass(this);
            RunningObjectTable.RegisterActiveObject("Word.Application", this);
        }

        public string Version { get { return "16.0"; } }
        public bool Visible { get; set; }
        public WdAlertLevel DisplayAlerts { get; set; }
        public string DefaultSaveFormat { get { return ""; } }
        public int BackgroundSavingStatus { get { return 0; } }
        public Documents Documents { get { return m_documents; } }
        public Document ActiveDocument { get { return m_active; } }
        public object ActiveWindow { get { return m_active?.ActiveWindow; } }
        public Selection Selection { get { return m_active?.WindowSelection; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return null; } }

        public event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        public event ApplicationEvents4_WindowActivateEventHandler WindowActivate;
        public event ApplicationEvents4_QuitEventHandler Quit;

        void _Application.Quit(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument) { ((_Application)this).Quit(); }

        /// <summary>Word quits: its documents close (saved when asked), it raises Quit and is no longer running.</summary>
        void _Application.Quit()
        {
            foreach (DocumentClass doc in m_documents.List.ToArray())
                doc.Close();
            Quit?.Invoke();
            RunningObjectTable.RevokeActiveObject("Word.Application", this);
        }

        /// <summary>The document's window becomes the active one.</summary>
        internal void Activate(DocumentClass doc)
        {
            m_active = doc;
            if (doc != null)
                WindowActivate?.Invoke(doc, doc.ActiveWindow);
        }

        /// <summary>Word's Save As command, which the host runs as the user does: DocumentBeforeSave of the active
        /// document with the dialog to show; Word's dialog is not rebuilt (cancelled) where a handler did not cancel.</summary>
        public void FileSaveAs()
        {
            bool saveAsUI = true, cancel = false;
            if (m_active != null)
                DocumentBeforeSave?.Invoke(m_active, ref saveAsUI, ref cancel);
        }

        /// <summary>A document never saved asks for a name (SaveAsUI), which nobody gives here.</summary>
        internal bool BeforeSave(DocumentClass doc)
        {
            bool saveAsUI = doc.Path == "", cancel = false;
            DocumentBeforeSave?.Invoke(doc, ref saveAsUI, ref cancel);
            return !cancel;
        }

        internal bool BeforeClose(DocumentClass doc)
        {
            bool cancel = false;
            DocumentBeforeClose?.Invoke(doc, ref cancel);
            return !cancel;
        }

        internal void Closed(DocumentClass doc)
        {
            m_documents.List.Remove(doc);
            if (m_active == doc)
                Activate(m_documents.List.LastOrDefault());
        }
    }

    class DocumentsClass : Documents
    {
        readonly ApplicationClass m_app;
        internal readonly List<DocumentClass> List = new List<DocumentClass>();

        internal DocumentsClass(ApplicationClass app) { m_app = app; }

        public int Count { get { return List.Count; } }
        public IEnumerator GetEnumerator() { return List.ToArray().GetEnumerator(); }

        public Document Add(ref object Template, ref object NewTemplate, ref object DocumentType, ref object Visible)
        {
            return Show(new DocumentClass(m_app, "", "Document" + (List.Count + 1), "", false));
        }

        public Document Open(ref object FileName, ref object ConfirmConversions, ref object ReadOnly, ref object AddToRecentFiles,
            ref object PasswordDocument, ref object PasswordTemplate, ref object Revert, ref object WritePasswordDocument,
            ref object WritePasswordTemplate, ref object Format, ref object Encoding, ref object Visible,
            ref object OpenAndRepair, ref object DocumentDirection, ref object NoEncodingDialog, ref object XMLTransform)
        {
            string path = Path.GetFullPath((string)FileName);
            string text = File.ReadAllText(path).Replace("\r\n", "\r").Replace('\n', '\r');
            return Show(new DocumentClass(m_app, Path.GetDirectoryName(path), Path.GetFileName(path), text, ReadOnly is bool && (bool)ReadOnly));
        }

        Document Show(DocumentClass doc)
        {
            List.Add(doc);
            m_app.Activate(doc);
            return doc;
        }
    }

    /// <summary>A text that ranges point into: a document's main text or a comment's; its ranges move with edits.</summary>
    class Story
    {
        internal readonly DocumentClass Document;
        internal readonly StringBuilder Text;
        internal readonly List<RangeClass> Live = new List<RangeClass>();

        internal Story(DocumentClass document, string text) { Document = document; Text = new StringBuilder(text); }

        /// <summary>Replaces the characters from start to end; the ranges after them move.</summary>
        internal void Replace(int start, int end, string text)
        {
            Text.Remove(start, end - start).Insert(start, text);
            int delta = text.Length - (end - start);
            foreach (RangeClass range in Live)
            {
                range.Start = range.Start >= end ? range.Start + delta : Math.Min(range.Start, start + text.Length);
                range.End = range.End >= end ? range.End + delta : Math.Min(range.End, start + text.Length);
            }
            Document.Saved = false;
        }
    }

    public class DocumentClass : Document
    {
        readonly ApplicationClass m_app;
        readonly WindowClass m_window;
        readonly BookmarksClass m_bookmarks;
        internal readonly Story Main;
        internal readonly List<CommentClass> CommentList = new List<CommentClass>();
        readonly Dictionary<object, DocumentProperty> m_properties = new Dictionary<object, DocumentProperty>();
        string m_path, m_name;

        internal DocumentClass(ApplicationClass app, string path, string name, string text, bool readOnly)
        {
            m_app = app;
            m_path = path;
            m_name = name;
            ReadOnly = readOnly;
            Saved = true;
            Main = new Story(this, text);
            m_window = new WindowClass(this);
            m_bookmarks = new BookmarksClass(this);
        }

        public Application Application { get { return m_app; } }
        public string FullName { get { return m_path == "" ? m_name : System.IO.Path.Combine(m_path, m_name); } }
        public string Name { get { return m_name; } }
        public string Path { get { return m_path; } }
        public bool ReadOnly { get; private set; }
        public bool ReadOnlyRecommended { get { return false; } }
        public int SaveFormat { get { return (int)WdSaveFormat.wdFormatXMLDocument; } }
        public bool Saved { get; set; }
        public Window ActiveWindow { get { return m_window; } }
        internal SelectionClass WindowSelection { get { return m_window.WindowSelection; } }
        public InlineShapes InlineShapes { get { return null; } }
        public dynamic CustomDocumentProperties { get { return m_properties; } }
        public Bookmarks Bookmarks { get { return m_bookmarks; } }
        public object Comments { get { return new CommentsClass(this, null); } }

        public Range Range(object Start = null, object End = null)
        {
            return new RangeClass(Main, Start == null ? 0 : Convert.ToInt32(Start), End == null ? Main.Text.Length : Convert.ToInt32(End));
        }

        /// <summary>Writes the text to the file, unless a handler of DocumentBeforeSave cancels.</summary>
        public void Save()
        {
            if (!m_app.BeforeSave(this) || m_path == "")
                return;
            File.WriteAllText(FullName, Main.Text.ToString().Replace('\r', '\n'));
            Saved = true;
        }

        public void SaveAs(object fileName = null)
        {
            string path = System.IO.Path.GetFullPath((string)fileName);
            m_path = System.IO.Path.GetDirectoryName(path);
            m_name = System.IO.Path.GetFileName(path);
            m_window.Retitle();
            ReadOnly = false;
            Save();
        }

        public void SaveAs2(ref object FileName, ref object FileFormat) { SaveAs(FileName); }

        /// <summary>Closes the document (DocumentBeforeClose first), saving it when SaveChanges is true.</summary>
        public void Close(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument)
        {
            if (!m_app.BeforeClose(this))
                return;
            if (SaveChanges is bool && (bool)SaveChanges && !Saved)
                Save();
            m_window.Destroy();
            m_app.Closed(this);
        }

        internal void Close()
        {
            object missing = Type.Missing;
            Close(ref missing, ref missing, ref missing);
        }
    }

    public class WindowClass : Window
    {
        readonly DocumentClass m_doc;
        internal readonly SelectionClass WindowSelection;
        IntPtr m_handle;

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr CreateWindowExW(int exStyle, string className, string windowName, int style, int x, int y,
            int width, int height, IntPtr parent, IntPtr menu, IntPtr instance, IntPtr param);

        [DllImport("user32.dll")]
        static extern bool DestroyWindow(IntPtr hWnd);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern bool SetWindowTextW(IntPtr hWnd, string text);

        internal WindowClass(DocumentClass doc)
        {
            m_doc = doc;
            Visible = true;
            WindowSelection = new SelectionClass(doc.Main);
            m_handle = CreateWindowExW(0, null, Caption, 0, 0, 0, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
        }

        /// <summary>The document was saved under another name: its window is titled by the new caption.</summary>
        internal void Retitle() { SetWindowTextW(m_handle, Caption); }

        /// <summary>The document has closed: its window goes.</summary>
        internal void Destroy()
        {
            DestroyWindow(m_handle);
            m_handle = IntPtr.Zero;
        }

        public bool Visible { get; set; }
        public string Caption { get { return m_doc.Name + " - Word"; } }
        public object Selection { get { return WindowSelection; } }
    }

    /// <summary>The window's selection: a range that Range.Select sets.</summary>
    public class SelectionClass : RangeClass, Selection
    {
        internal SelectionClass(Story story) : base(story, 0, 0) { }

        public Range Range { get { return new RangeClass(Story, Start, End); } }
        public WdSelectionType Type { get { return Start == End ? WdSelectionType.wdSelectionIP : WdSelectionType.wdSelectionNormal; } }
    }

    public class RangeClass : Range
    {
        internal readonly Story Story;

        internal RangeClass(Story story, int start, int end)
        {
            Story = story;
            Start = Math.Max(0, Math.Min(start, story.Text.Length));
            End = Math.Max(Start, Math.Min(end, story.Text.Length));
            story.Live.Add(this);
        }

        public Application Application { get { return Story.Document.Application; } }
        public Document Document { get { return Story.Document; } }
        public int Start { get; set; }
        public int End { get; set; }
        public object Cells { get { return null; } }
        public object Rows { get { return null; } }
        public object Find { get { return null; } }
        public object ListFormat { get { return null; } }
        public Hyperlinks Hyperlinks { get { return null; } }
        public object Comments { get { return new CommentsClass(Story.Document, this); } }
        public Paragraphs Paragraphs { get { return new ParagraphsClass(this); } }

        public string Text
        {
            get { return Story.Text.ToString(Start, End - Start); }
            set { Edit(Start, End, value ?? ""); }
        }

        public bool InRange(Range range) { return range.Start <= Start && End <= range.End; }
        public void InsertBefore(string text) { Edit(Start, Start, text); }
        public void InsertAfter(string text) { Edit(End, End, text); }

        /// <summary>Replaces text from one position to another; the range takes in what it puts at its ends.</summary>
        void Edit(int from, int to, string text)
        {
            int start = Start;
            Story.Replace(from, to, text);
            Start = start;
        }
        public void Select() { SelectionClass selection = Story.Document.WindowSelection; selection.Start = Start; selection.End = End; }

        /// <summary>Puts the text on the clipboard, as RTF and as plain text.</summary>
        public void Copy()
        {
            var rtf = new StringBuilder(@"{\rtf1\ansi\deff0{\fonttbl{\f0 Calibri;}}\f0 ");
            foreach (char c in Text)
                rtf.Append(c == '\r' ? @"\par " : c == '\t' ? @"\tab " : c == '\\' || c == '{' || c == '}' ? "\\" + c
                    : c > 127 ? @"\u" + (short)c + "?" : c.ToString());
            var data = new DataObject();
            data.SetData(DataFormats.Rtf, rtf.Append('}').ToString());
            data.SetData(DataFormats.UnicodeText, Text.Replace("\r", "\r\n"));
            Clipboard.SetDataObject(data, true);
        }

        public void Cut() { Copy(); Text = ""; }
        public void Paste() { Text = Clipboard.GetText().Replace("\r\n", "\r").Replace('\n', '\r'); }
    }

    class ParagraphsClass : Paragraphs
    {
        readonly List<ParagraphClass> m_list = new List<ParagraphClass>();

        /// <summary>The paragraphs that the range touches, each to its end mark.</summary>
        internal ParagraphsClass(RangeClass range)
        {
            string text = range.Story.Text.ToString();
            for (int start = 0; start < text.Length || start == 0;)
            {
                int end = text.IndexOf('\r', start);
                end = end < 0 ? text.Length : end + 1;
                if (end > range.Start && (start < range.End || start == range.Start))
                    m_list.Add(new ParagraphClass(range.Story, start, end));
                if (end >= text.Length)
                    break;
                start = end;
            }
        }

        public int Count { get { return m_list.Count; } }
        public Paragraph First { get { return m_list.FirstOrDefault(); } }
        public Paragraph Last { get { return m_list.LastOrDefault(); } }
        public Paragraph Item(int index) { return m_list[index - 1]; }
        public IEnumerator GetEnumerator() { return m_list.GetEnumerator(); }
    }

    class ParagraphClass : Paragraph
    {
        readonly RangeClass m_range;

        internal ParagraphClass(Story story, int start, int end) { m_range = new RangeClass(story, start, end); }

        public Range Range { get { return m_range; } }

        /// <summary>The paragraph after this one in the text, else null.</summary>
        public Paragraph Next(object count = null)
        {
            Story story = m_range.Story;
            if (m_range.End >= story.Text.Length)
                return null;
            return new ParagraphsClass(new RangeClass(story, m_range.End, m_range.End)).First;
        }
    }

    class BookmarksClass : Bookmarks
    {
        readonly DocumentClass m_doc;
        readonly List<BookmarkClass> m_list = new List<BookmarkClass>();

        internal BookmarksClass(DocumentClass doc) { m_doc = doc; }

        public int Count { get { return m_list.Count; } }
        public IEnumerator GetEnumerator() { return m_list.ToArray().GetEnumerator(); }
        public bool Exists(string Name) { return m_list.Any(b => string.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase)); }

        /// <summary>Marks the range (the selection when none is given) under the name, in place of a bookmark of that name.</summary>
        public Bookmark Add(string Name, object Range = null)
        {
            Range range = (Range as Range) ?? m_doc.WindowSelection;
            m_list.RemoveAll(b => string.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase));
            var bookmark = new BookmarkClass(this, Name, new RangeClass(m_doc.Main, range.Start, range.End));
            m_list.Add(bookmark);
            return bookmark;
        }

        /// <summary>The bookmark by name or by its 1-based number.</summary>
        public Bookmark Item(object index)
        {
            if (index is string)
                return m_list.First(b => string.Equals(b.Name, (string)index, StringComparison.OrdinalIgnoreCase));
            return m_list[Convert.ToInt32(index) - 1];
        }

        internal void Remove(BookmarkClass bookmark) { m_list.Remove(bookmark); }
    }

    class BookmarkClass : Bookmark
    {
        readonly BookmarksClass m_owner;

        internal BookmarkClass(BookmarksClass owner, string name, RangeClass range) { m_owner = owner; Name = name; Range = range; }

        public string Name { get; private set; }
        public Range Range { get; private set; }
        public void Delete() { m_owner.Remove(this); }
    }

    /// <summary>The comments of a document, or those whose marked text lies in a range.</summary>
    public class CommentsClass : IEnumerable
    {
        readonly DocumentClass m_doc;
        readonly RangeClass m_scope;

        internal CommentsClass(DocumentClass doc, RangeClass scope) { m_doc = doc; m_scope = scope; }

        List<CommentClass> List
        {
            get { return m_doc.CommentList.Where(c => m_scope == null || c.Scope.InRange(m_scope)).ToList(); }
        }

        public int Count { get { return List.Count; } }
        public Comment Item(int index) { return List[index - 1]; }
        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }

        /// <summary>A comment with the text on the range.</summary>
        public Comment Add(Range Range, object Text = null)
        {
            var comment = new CommentClass(m_doc, new RangeClass(m_doc.Main, Range.Start, Range.End), Convert.ToString(Text));
            m_doc.CommentList.Add(comment);
            return comment;
        }
    }

    public class CommentClass : Comment
    {
        readonly DocumentClass m_doc;
        internal readonly RangeClass Scope;

        internal CommentClass(DocumentClass doc, RangeClass scope, string text)
        {
            m_doc = doc;
            Scope = scope;
            var story = new Story(doc, text);
            Range = new RangeClass(story, 0, text.Length);
        }

        public string Author { get; set; }
        public string Initial { get; set; }
        public bool ShowTip { get; set; }
        /// <summary>The comment's own text.</summary>
        public Range Range { get; private set; }
        public void Delete() { m_doc.CommentList.Remove(this); }
    }
}
