// The Office applications that the host plays, over their stand-ins (stubs/Microsoft.Office.Interop.*): each starts by
// its ProgId, and the host does in it what the user does: selects, types, saves (Office's built-in Save), closes and
// quits.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;
using Word = Microsoft.Office.Interop.Word;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Visio = Microsoft.Office.Interop.Visio;
using MSProject = Microsoft.Office.Interop.MSProject;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace OfficeHost
{
    abstract class OfficeApplication
    {
        /// <summary>The application's automation object, which Office hands to its add-ins.</summary>
        public object Application { get; protected set; }
        /// <summary>The ribbon Office asks the add-in for (its main window's).</summary>
        public abstract string RibbonId { get; }
        /// <summary>The window a ribbon control stands in, handed to the callbacks.</summary>
        public virtual object Context { get { return null; } }
        /// <summary>The active document: its full name, and whether it is read-only; "" where none is open.</summary>
        public abstract string Active { get; }
        /// <summary>The open documents' full names.</summary>
        public abstract IEnumerable<string> Documents { get; }
        public abstract string Select(string what);
        public abstract void Type(string text);
        public abstract void Save();
        public abstract void Close();
        public abstract void Quit();
        /// <summary>The application's Save As of the active document: whether it was saved as (a cancelled dialog:
        /// false); null where it is not rebuilt.</summary>
        public virtual bool? SaveAs() { return null; }
        /// <summary>What an add-in left in the active document (bookmarks, comments, defined names).</summary>
        public virtual string Marks() { return ""; }

        /// <summary>The application of that name starts (Word, Excel, PowerPoint, Visio, Project or Outlook); Office
        /// lists the add-in among its COM add-ins.</summary>
        public static OfficeApplication Start(string name, COMAddIn addIn)
        {
            // Start matches the name exactly and case-sensitively, so "word" throws
            // ArgumentException. After construction it looks up COMAddIns by reflection on the
            // automation object's runtime type. Only a value that is a COMAddInsClass receives the
            // add-in; any other value is skipped without error through the as cast and ?. call.
            OfficeApplication application;
            switch (name)
            {
                case "Word": application = new WordApplication(); break;
                case "Excel": application = new ExcelApplication(); break;
                case "PowerPoint": application = new PowerPointApplication(); break;
                case "Visio": application = new VisioApplication(); break;
                case "Project": application = new ProjectApplication(); break;
                case "Outlook": application = new OutlookApplication(); break;
                default: throw new ArgumentException("no Office application \"" + name + "\" (Word, Excel, PowerPoint, Visio, Project, Outlook)");
            }
            (application.Application.GetType().GetProperty("COMAddIns").GetValue(application.Application) as COMAddInsClass)?.Add(addIn);
            return application;
        }

        /// <summary>
        /// Interaction.CreateObject creates the object from its ProgId, as VBA's CreateObject does.
        /// Each subclass casts the result in a field initializer, which runs before any constructor
        /// body, so an object of another type fails with InvalidCastException while the application
        /// is still being built.
        /// </summary>
        protected static object Create(string progId)
        {
            return Microsoft.VisualBasic.Interaction.CreateObject(progId);
        }

        /// <summary>
        /// The display form that Active returns: for example ("report.docx", true) gives
        /// "report.docx (read-only)", and ("report.docx", false) gives "report.docx".
        /// </summary>
        protected static string Name(string fullName, bool readOnly)
        {
            return fullName + (readOnly ? " (read-only)" : "");
        }
    }

    class WordApplication : OfficeApplication
    {
        /// <summary>
        /// Created when the object is built. The constructor then hands it to Application, which
        /// Start needs to be non-null when it reads COMAddIns.
        /// </summary>
        readonly Word.Application m_word = (Word.Application)Create("Word.Application");

        public WordApplication() { Application = m_word; m_word.Visible = true; }

        public override string RibbonId { get { return "Microsoft.Word.Document"; } }
        /// <summary>
        /// With no document open this is "", never null. The name and read-only flag come from the
        /// same document instance.
        /// </summary>
        public override string Active { get { Word.Document doc = m_word.ActiveDocument; return doc == null ? "" : Name(doc.FullName, doc.ReadOnly); } }
        public override IEnumerable<string> Documents { get { return m_word.Documents.Cast<Word.Document>().Select(d => d.FullName); } }

        /// <summary>The user selects the first place of the text in the active document.</summary>
        public override string Select(string text)
        {
            Word.Document doc = m_word.ActiveDocument;
            // Finds only the first ordinal, case-sensitive match in the whole document's text. A
            // missing document and missing text both give -1 and the same message. For "Hello
            // world" and "world", at is 6 and Range(6, 11) is selected. An empty search string
            // matches at 0 and selects an empty range.
            int at = doc == null ? -1 : doc.Range().Text.IndexOf(text, StringComparison.Ordinal);
            if (at < 0)
                return "select: \"" + text + "\" is not in the document";
            doc.Range(at, at + text.Length).Select();
            return "selected \"" + text + "\"";
        }

        /// <summary>The text takes the selection's place.</summary>
        public override void Type(string text) { m_word.Selection.Text = text; }
        /// <summary>
        /// Save, Close and Marks act on ActiveDocument, so Save and Close need an open document to
        /// act on.
        /// </summary>
        public override void Save() { m_word.ActiveDocument.Save(); }
        /// <summary>
        /// Success is read from a change in Active. A new name, for example "a.docx" becoming
        /// "b.docx", or a changed read-only mark gives true. A cancelled dialog leaves Active equal
        /// and gives false.
        /// </summary>
        public override bool? SaveAs() { string before = Active; ((Word.ApplicationClass)m_word).FileSaveAs(); return Active != before; }
        public override void Close()
        {
            // Missing.Value fills Word's three optional by-reference Close parameters
            // (SaveChanges, OriginalFormat, RouteDocument), so Word applies its own defaults for
            // each.
            object missing = System.Reflection.Missing.Value;
            m_word.ActiveDocument.Close(ref missing, ref missing, ref missing);
        }
        /// <summary>
        /// The cast to _Application picks the Quit method. On Word.Application itself, Quit is
        /// ambiguous between that method and the Quit event.
        /// </summary>
        public override void Quit() { ((Word._Application)m_word).Quit(); }

        /// <summary>The bookmarks and comments of the active document.</summary>
        public override string Marks()
        {
            Word.Document doc = m_word.ActiveDocument;
            if (doc == null)
                return "";
            var marks = new System.Text.StringBuilder();
            // Bookmarks are listed first, then comments, one line each, for example "  bookmark
            // Intro: "Hello"". With neither present the result is "".
            foreach (Word.Bookmark bookmark in doc.Bookmarks)
                marks.AppendLine("  bookmark " + bookmark.Name + ": \"" + bookmark.Range.Text + "\"");
            // Comments is enumerated through the non-generic IEnumerable, and each item is cast to
            // Word.Comment.
            foreach (Word.Comment comment in (System.Collections.IEnumerable)doc.Comments)
                marks.AppendLine("  comment " + comment.Range.Text + " by " + comment.Author);
            return marks.ToString();
        }
    }

    class ExcelApplication : OfficeApplication
    {
        readonly Excel.Application m_excel = (Excel.Application)Create("Excel.Application");

        public ExcelApplication() { Application = m_excel; m_excel.Visible = true; }

        public override string RibbonId { get { return "Microsoft.Excel.Workbook"; } }
        public override string Active { get { Excel.Workbook book = m_excel.ActiveWorkbook; return book == null ? "" : Name(book.FullName, book.ReadOnly); } }
        public override IEnumerable<string> Documents { get { return m_excel.Workbooks.Cast<Excel.Workbook>().Select(b => b.FullName); } }

        /// <summary>The user selects the cells of the address (A2:C3) in the active workbook.</summary>
        public override string Select(string address)
        {
            // Checked before Range is called, so an empty Excel gives a message instead of a call
            // against no workbook.
            if (m_excel.ActiveWorkbook == null)
                return "select: no workbook is open";
            try
            {
                // Only ArgumentException, which is how an invalid reference surfaces here, becomes
                // a "select:" message. Any other exception reaches the caller.
                m_excel.Range(address).Select();
            }
            catch (ArgumentException e)
            {
                // Excel: the reference is not valid
                return "select: " + e.Message;
            }
            return "selected " + address;
        }

        /// <summary>The text goes into the active cell.</summary>
        public override void Type(string text) { m_excel.ActiveCell.Value = text; }
        public override void Save() { m_excel.ActiveWorkbook.Save(); }
        public override void Close() { m_excel.ActiveWorkbook.Close(); }
        public override void Quit() { m_excel.Quit(); }

        /// <summary>The defined names of the active workbook, with their cells.</summary>
        public override string Marks()
        {
            Excel.Workbook book = m_excel.ActiveWorkbook;
            if (book == null)
                return "";
            // Each defined name becomes one line carrying its range's Address as that range
            // reports it. Both casts assume the concrete NameClass and RangeClass types, and
            // another type throws InvalidCastException.
            return string.Concat(((System.Collections.IEnumerable)book.Names).Cast<Excel.NameClass>()
                .Select(n => "  name " + n.Name + ": " + ((Excel.RangeClass)n.RefersToRange).Address + Environment.NewLine));
        }
    }

    class PowerPointApplication : OfficeApplication
    {
        readonly PowerPoint.Application m_powerPoint = (PowerPoint.Application)Create("PowerPoint.Application");

        /// <summary>
        /// PowerPoint's Visible is an MsoTriState, not a bool, so msoTrue stands in for true.
        /// </summary>
        public PowerPointApplication() { Application = m_powerPoint; m_powerPoint.Visible = MsoTriState.msoTrue; }

        public override string RibbonId { get { return "Microsoft.PowerPoint.Presentation"; } }
        public override string Active
        {
            // ReadOnly is also an MsoTriState, so only msoTrue counts as read-only.
            get { PowerPoint.Presentation show = m_powerPoint.ActivePresentation; return show == null ? "" : Name(show.FullName, show.ReadOnly == MsoTriState.msoTrue); }
        }
        public override IEnumerable<string> Documents { get { return m_powerPoint.Presentations.Cast<PowerPoint.Presentation>().Select(p => p.FullName); } }
        /// <summary>
        /// Select, in this and the other applications with no text selection, still returns a
        /// "select:" line, so the host prints a reason instead of failing.
        /// </summary>
        public override string Select(string what) { return "select: PowerPoint selects no text here"; }
        /// <summary>A slide of the text.</summary>
        public override void Type(string text) { ((PowerPoint.PresentationClass)m_powerPoint.ActivePresentation).Type(text); }
        public override void Save() { m_powerPoint.ActivePresentation.Save(); }
        public override void Close() { m_powerPoint.ActivePresentation.Close(); }
        public override void Quit() { m_powerPoint.Quit(); }
    }

    class VisioApplication : OfficeApplication
    {
        readonly Visio.Application m_visio = (Visio.Application)Create("Visio.Application");

        public VisioApplication() { Application = m_visio; m_visio.Visible = true; }

        public override string RibbonId { get { return "Microsoft.Visio.Drawing"; } }
        /// <summary>
        /// Visio reports ReadOnly as a number, and any nonzero value counts as read-only.
        /// </summary>
        public override string Active { get { Visio.Document doc = m_visio.ActiveDocument; return doc == null ? "" : Name(doc.FullName, doc.ReadOnly != 0); } }
        public override IEnumerable<string> Documents { get { return m_visio.Documents.Cast<Visio.Document>().Select(d => d.FullName); } }
        public override string Select(string what) { return "select: Visio selects no text here"; }
        /// <summary>A shape of the text.</summary>
        public override void Type(string text) { ((Visio.DocumentClass)m_visio.ActiveDocument).Type(text); }
        public override void Save() { m_visio.ActiveDocument.Save(); }
        public override void Close() { m_visio.ActiveDocument.Close(); }
        public override void Quit() { m_visio.Quit(); }
    }

    class ProjectApplication : OfficeApplication
    {
        readonly MSProject.Application m_project = (MSProject.Application)Create("MSProject.Application");

        public ProjectApplication() { Application = m_project; m_project.Visible = true; }

        public override string RibbonId { get { return "Microsoft.Project.Project"; } }
        public override string Active { get { MSProject.Project project = m_project.ActiveProject; return project == null ? "" : Name(project.FullName, project.ReadOnly); } }
        public override IEnumerable<string> Documents { get { return m_project.Projects.Cast<MSProject.Project>().Select(p => p.FullName); } }
        public override string Select(string what) { return "select: Project selects no text here"; }
        /// <summary>A task of the text.</summary>
        public override void Type(string text) { ((MSProject.ProjectClass)m_project.ActiveProject).Type(text); }
        /// <summary>
        /// FileSave is an application command and acts on the active project, not on a project
        /// object.
        /// </summary>
        public override void Save() { m_project.FileSave(); }
        /// <summary>
        /// pjPromptSave lets the user be asked whether to save pending changes before the active
        /// project closes.
        /// </summary>
        public override void Close() { m_project.FileCloseEx(MSProject.PjSaveType.pjPromptSave, false, false); }
        public override void Quit() { m_project.Quit(); }
    }

    class OutlookApplication : OfficeApplication
    {
        readonly Outlook.ApplicationClass m_outlook = (Outlook.ApplicationClass)Create("Outlook.Application");

        public OutlookApplication() { Application = m_outlook; }

        public override string RibbonId { get { return "Microsoft.Outlook.Explorer"; } }
        /// <summary>
        /// Only Outlook gives a Context, its explorer, so the ribbon callbacks receive that window.
        /// The other applications pass null.
        /// </summary>
        public override object Context { get { return m_outlook.Explorer; } }
        /// <summary>
        /// The subjects of the selected mails are joined with ", ", so an empty selection gives "".
        /// Every selected item is cast to MailItem.
        /// </summary>
        public override string Active { get { return string.Join(", ", m_outlook.Explorer.Selection.Cast<Outlook.MailItem>().Select(m => m.Subject)); } }
        /// <summary>
        /// The explorer opens no documents, so the list is always empty.
        /// </summary>
        public override IEnumerable<string> Documents { get { return new string[0]; } }

        /// <summary>The user selects the mail of that subject in the explorer.</summary>
        public override string Select(string subject)
        {
            // Subjects are compared with ==, which is exact and case-sensitive, and the first
            // match wins. With none, the message lists every subject that is there.
            Outlook.MailItemClass mail = m_outlook.Explorer.Items.FirstOrDefault(m => m.Subject == subject);
            if (mail == null)
                return "select: no mail \"" + subject + "\" in " + string.Join(", ", m_outlook.Explorer.Items.Select(m => "\"" + m.Subject + "\""));
            // The selection is cleared first so that exactly this mail is selected afterwards. For
            // example, a match might report: selected the mail "Order" (2 attachments).
            m_outlook.Explorer.ClearSelection();
            m_outlook.Explorer.AddToSelection(mail);
            return "selected the mail \"" + subject + "\" (" + mail.Attachments.Count + " attachments)";
        }

        /// <summary>
        /// Type, Save and Close throw InvalidOperationException here instead of returning, so the
        /// caller sees that the explorer has no document.
        /// </summary>
        public override void Type(string text) { throw new InvalidOperationException("the explorer has no document to type in"); }
        public override void Save() { throw new InvalidOperationException("the explorer has no document to save"); }
        public override void Close() { throw new InvalidOperationException("the explorer has no document to close"); }
        /// <summary>
        /// The cast to _Application picks the Quit method over the Quit event of the same name, as
        /// with Word.
        /// </summary>
        public override void Quit() { ((Outlook._Application)m_outlook).Quit(); }
    }
}
