// Stand-in for Excel itself (a host program, not rebuilt): a plain application that a host or a test starts. It
// registers itself as the running "Excel.Application" (stubs/RunningObjectTable) until it quits. A workbook is a text
// file of one sheet: a line a row, its cells separated by tabs; after a line "[names]", a line a defined name: its
// name, the cells it refers to (e.g. A2:C2,A3:C3) and its comment, separated by tabs. Opening reads the file, saving
// writes it back (WorkbookBeforeSave first); while EnableEvents is off no event is raised. A range is a rectangle of
// cells or a union of them; a cell keeps its value, fill and validation while its workbook is open (fills and
// validations are not written). The host does what the user does: a range's Select makes the selection, whose first
// cell is the active cell. No formulas, formats, charts or shapes; Excel's own dialogs (open, save as, FileDialog)
// are not rebuilt: a command that would show one is cancelled.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    public class ApplicationClass : Application, Workbooks
    {
        const int SaveAsCommand = 748;
        readonly List<WorkbookClass> m_open = new List<WorkbookClass>();
        readonly RecentFilesClass m_recent = new RecentFilesClass();
        WorkbookClass m_active;
        string m_caption;

        /// <summary>Excel starts: it is the running "Excel.Application" until it quits.</summary>
        public ApplicationClass()
        {
            DisplayAlerts = EnableEvents = true;
            CommandBars = new CommandBarsClass(Execute);
            RunningObjectTable.RegisterActiveObject("Excel.Application", this);
        }

        public string Version { get { return "16.0"; } }
        public string Caption
        {
            get { return m_caption ?? (m_active == null ? "" : m_active.Name + " - ") + "Excel"; }
            set { m_caption = value; }
        }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public bool EnableEvents { get; set; }
        public bool Ready { get { return true; } }
        public XlFileFormat DefaultSaveFormat { get { return XlFileFormat.xlOpenXMLWorkbook; } }
        public XlWindowState WindowState { get; set; }
        public Workbooks Workbooks { get { return this; } }
        public Workbook ActiveWorkbook { get { return m_active; } }
        public object ActiveSheet { get { return m_active?.Sheet; } }
        public Range ActiveCell { get { return m_active?.Sheet.Selection.CellAt(1); } }
        public object ActiveWindow { get { return m_active; } }
        public object Selection { get { return m_active?.Sheet.Selection; } }
        public RecentFiles RecentFiles { get { return m_recent; } }
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public CommandBars CommandBars { get; private set; }
        public FileDialogs FileDialog { get { return null; } }

        public event AppEvents_WorkbookBeforeSaveEventHandler WorkbookBeforeSave;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WindowActivateEventHandler WindowActivate;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_WorkbookDeactivateEventHandler WorkbookDeactivate;

        /// <summary>Cells of the active sheet by their address (A1, A1:C3, A1:C1,A3:C3) or a defined name; from one
        /// cell or range to another, the rectangle that spans both.</summary>
        public Range Range(object cell1, object cell2 = null)
        {
            if (cell1 is string)
                return m_active.Sheet.Parse((string)cell1);
            var first = (RangeClass)cell1;
            return cell2 == null ? first : first.Span((RangeClass)cell2);
        }

        public Range Intersect(object arg1, object arg2) { return ((RangeClass)arg1).Intersect((RangeClass)arg2); }
        public Range Union(object arg1, object arg2) { return ((RangeClass)arg1).Union((RangeClass)arg2); }

        /// <summary>Excel quits: its workbooks close without saving, and it is no longer running.</summary>
        public void Quit()
        {
            foreach (WorkbookClass book in Snapshot())
                book.Close(false);
            RunningObjectTable.RevokeActiveObject("Excel.Application", this);
        }

        /// <summary>A menu command: Save As asks WorkbookBeforeSave with its dialog to show (the dialog is not
        /// rebuilt: cancelled); the others show Excel's own dialogs (cancelled too).</summary>
        void Execute(int id)
        {
            if (id == SaveAsCommand && m_active != null)
                RaiseBeforeSave(m_active, true);
        }

        public int Count { get { return Snapshot().Length; } }
        Workbook Workbooks.this[object Index] { get { return Item(Index); } }
        public Workbook get_Item(object Index) { return Item(Index); }
        public IEnumerator GetEnumerator() { return Snapshot().GetEnumerator(); }

        /// <summary>The workbooks open, by a copy: the add-in's timer goes through them on another thread.</summary>
        internal WorkbookClass[] Snapshot()
        {
            lock (m_open)
                return m_open.ToArray();
        }

        WorkbookClass Item(object index)
        {
            WorkbookClass[] open = Snapshot();
            if (index is string)
                return open.First(b => string.Equals(b.Name, (string)index, StringComparison.OrdinalIgnoreCase));
            return open[Convert.ToInt32(index) - 1];
        }

        /// <summary>Opens the workbook (an open one is activated again); none where one of the same name from another
        /// folder is open, as Excel opens no two workbooks of one name.</summary>
        public Workbook Open(string Filename, object UpdateLinks, object ReadOnly, object Format, object Password,
            object WriteResPassword, object IgnoreReadOnlyRecommended, object Origin, object Delimiter, object Editable,
            object Notify, object Converter, object AddToMru, object Local, object CorruptLoad)
        {
            string path = System.IO.Path.GetFullPath(Filename);
            WorkbookClass book = Snapshot().FirstOrDefault(b => string.Equals(b.FullName, path, StringComparison.OrdinalIgnoreCase));
            if (book == null)
            {
                if (Snapshot().Any(b => string.Equals(b.Name, System.IO.Path.GetFileName(path), StringComparison.OrdinalIgnoreCase)))
                    return null;
                bool readOnly = ReadOnly is bool && (bool)ReadOnly || (File.GetAttributes(path) & FileAttributes.ReadOnly) != 0;
                book = new WorkbookClass(this, path, readOnly);
                lock (m_open)
                    m_open.Add(book);
                if (AddToMru is bool && (bool)AddToMru)
                    m_recent.List.Add(new RecentFileClass(m_recent, path));
            }
            Activate(book);
            return book;
        }

        /// <summary>The workbook's window becomes the active one.</summary>
        internal void Activate(WorkbookClass book)
        {
            WorkbookClass previous = m_active;
            if (previous == book)
                return;
            m_active = book;
            if (!EnableEvents)
                return;
            if (previous != null)
                WorkbookDeactivate?.Invoke(previous);
            if (book != null)
            {
                WorkbookActivate?.Invoke(book);
                WindowActivate?.Invoke(book, book);
            }
        }

        internal bool RaiseBeforeSave(WorkbookClass book, bool saveAsUI)
        {
            bool cancel = false;
            if (EnableEvents)
                WorkbookBeforeSave?.Invoke(book, saveAsUI, ref cancel);
            return !cancel;
        }

        internal bool RaiseBeforeClose(WorkbookClass book)
        {
            bool cancel = false;
            if (EnableEvents)
                WorkbookBeforeClose?.Invoke(book, ref cancel);
            return !cancel;
        }

        internal void Closed(WorkbookClass book)
        {
            lock (m_open)
                m_open.Remove(book);
            if (m_active == book)
            {
                m_active = null;
                Activate(Snapshot().LastOrDefault());
            }
        }
    }

    /// <summary>A workbook of one sheet, with its one window.</summary>
    public class WorkbookClass : Workbook, Windows, Window
    {
        internal readonly ApplicationClass App;
        internal readonly WorksheetClass Sheet;
        internal readonly NamesClass NameList;

        internal WorkbookClass(ApplicationClass app, string fullName, bool readOnly)
        {
            App = app;
            FullName = fullName;
            ReadOnly = readOnly;
            Visible = true;
            Sheet = new WorksheetClass(this);
            NameList = new NamesClass(this);
            string[] lines = File.ReadAllLines(fullName);
            int names = Array.IndexOf(lines, "[names]");
            for (int row = 0; row < (names < 0 ? lines.Length : names); row++)
            {
                string[] cells = lines[row].Split('\t');
                for (int column = 0; column < cells.Length; column++)
                    if (cells[column] != "")
                        Sheet.Cell(new Point(column + 1, row + 1)).Value = cells[column];
            }
            for (int i = names + 1; names >= 0 && i < lines.Length; i++)
            {
                string[] name = lines[i].Split('\t');
                if (name.Length > 1)
                    NameList.Add(name[0], Sheet.Parse(name[1])).Comment = name.Length > 2 ? name[2] : "";
            }
            Saved = true;
        }

        public Application Application { get { return App; } }
        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public string CodeName { get { return "ThisWorkbook"; } }
        public object Names { get { return NameList; } }
        public bool ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public bool Final { get; set; }
        public Windows Windows { get { return this; } }
        public void Activate() { App.Activate(this); }

        /// <summary>Closes the workbook (WorkbookBeforeClose first), saving it when SaveChanges is true.</summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (!App.RaiseBeforeClose(this))
                return;
            if (SaveChanges is bool && (bool)SaveChanges && !Saved)
                Save();
            App.Closed(this);
        }

        /// <summary>Writes the workbook to its file, unless a handler of WorkbookBeforeSave cancels; a read-only one
        /// would take Excel's save-as dialog, which is not rebuilt.</summary>
        public void Save()
        {
            if (App.RaiseBeforeSave(this, false) && !ReadOnly)
                Write();
        }

        /// <summary>Writes the workbook to another file (WorkbookBeforeSave first), which it then is.</summary>
        public void SaveAs(object Filename = null)
        {
            if (!App.RaiseBeforeSave(this, false))
                return;
            FullName = System.IO.Path.GetFullPath((string)Filename);
            ReadOnly = false;
            Write();
        }

        public void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword, object ReadOnlyRecommended,
            object CreateBackup, XlSaveAsAccessMode AccessMode, object ConflictResolution, object AddToMru,
            object TextCodepage, object TextVisualLayout, object Local)
        {
            SaveAs(Filename);
        }

        void Write()
        {
            var text = new StringBuilder();
            Point[] cells = Sheet.Cells.Where(c => c.Value.Value != null).Select(c => c.Key).ToArray();
            for (int row = 1; row <= cells.Select(c => c.Y).DefaultIfEmpty(0).Max(); row++)
            {
                int columns = cells.Where(c => c.Y == row).Select(c => c.X).DefaultIfEmpty(0).Max();
                text.AppendLine(string.Join("\t", Enumerable.Range(1, columns).Select(column => Sheet.ValueOf(new Point(column, row)))));
            }
            if (NameList.Count > 0)
                text.AppendLine("[names]");
            foreach (NameClass name in NameList.List)
                text.AppendLine(name.Name + "\t" + name.Cells.Address.Replace("$", "") + "\t" + name.Comment);
            File.WriteAllText(FullName, text.ToString());
            Saved = true;
        }

        // its window
        public int Count { get { return 1; } }
        public Window this[object Index] { get { return this; } }
        public IEnumerator GetEnumerator() { return new[] { this }.GetEnumerator(); }
        public bool Visible { get; set; }
        object Window.Activate() { Activate(); return true; }
    }

    /// <summary>A cell's value, fill and validation.</summary>
    class CellData
    {
        public string Value;
        public object Color;
        public object ColorIndex;
        public ValidationClass.Rule Validation;
    }

    public class WorksheetClass : _Worksheet
    {
        internal readonly WorkbookClass Book;
        internal readonly Dictionary<Point, CellData> Cells = new Dictionary<Point, CellData>();
        internal RangeClass Selection;

        internal WorksheetClass(WorkbookClass book)
        {
            Book = book;
            Selection = new RangeClass(this, new[] { new Rectangle(1, 1, 1, 1) });
        }

        /// <summary>No shapes (pictures, embedded objects) on the stand-in's sheets.</summary>
        public Shapes Shapes { get { return null; } }
        public void Activate() { Book.Activate(); }

        internal CellData Cell(Point cell)
        {
            CellData data;
            if (!Cells.TryGetValue(cell, out data))
                Cells[cell] = data = new CellData();
            return data;
        }

        internal string ValueOf(Point cell)
        {
            CellData data;
            return Cells.TryGetValue(cell, out data) ? data.Value : null;
        }

        /// <summary>The cells of an address (A1, $A$1:$C$3, A1:C1,A3:C3) or of the workbook's defined name.</summary>
        internal RangeClass Parse(string reference)
        {
            NameClass name = Book.NameList.List.FirstOrDefault(n => string.Equals(n.Name, reference, StringComparison.OrdinalIgnoreCase));
            if (name != null)
                return name.Cells;
            return new RangeClass(this, reference.TrimStart('=').Split(',').Select(area =>
            {
                Point[] corners = area.Replace("$", "").Split(':').Select(CellOf).ToArray();
                Point from = corners[0], to = corners[corners.Length - 1];
                return Rectangle.FromLTRB(Math.Min(from.X, to.X), Math.Min(from.Y, to.Y), Math.Max(from.X, to.X) + 1, Math.Max(from.Y, to.Y) + 1);
            }));
        }

        /// <summary>A cell's column and row from its name (B12: column 2, row 12).</summary>
        static Point CellOf(string cell)
        {
            int i = 0, column = 0;
            while (i < cell.Length && char.IsLetter(cell[i]))
                column = column * 26 + char.ToUpperInvariant(cell[i++]) - 'A' + 1;
            if (column == 0 || i == cell.Length)
                throw new ArgumentException("'" + cell + "' names no cell and no defined name of the workbook");
            return new Point(column, int.Parse(cell.Substring(i), CultureInfo.InvariantCulture));
        }

        internal static string ColumnName(int column)
        {
            string name = "";
            for (; column > 0; column = (column - 1) / 26)
                name = (char)('A' + (column - 1) % 26) + name;
            return name;
        }
    }

    /// <summary>Cells of a sheet: a rectangle, or the union of several.</summary>
    public class RangeClass : Range
    {
        internal readonly WorksheetClass Sheet;
        internal readonly Rectangle[] Areas;

        internal RangeClass(WorksheetClass sheet, IEnumerable<Rectangle> areas)
        {
            Sheet = sheet;
            Areas = areas.ToArray();
        }

        Point First { get { return Areas[0].Location; } }

        /// <summary>The cells, area by area and row by row, each once.</summary>
        IEnumerable<Point> Points
        {
            get
            {
                return Areas.SelectMany(a => Enumerable.Range(a.Top, a.Height).SelectMany(row => Enumerable.Range(a.Left, a.Width).Select(column => new Point(column, row)))).Distinct();
            }
        }

        RangeClass Cell(int column, int row) { return new RangeClass(Sheet, new[] { new Rectangle(column, row, 1, 1) }); }

        /// <summary>A cell counted from the range's first, by row and column, or by number across the first area's
        /// width and down (a single column: down the column), beyond the range too.</summary>
        public object this[object rowIndex, object columnIndex = null]
        {
            get { return CellAt(rowIndex, columnIndex); }
            set { CellAt(rowIndex, columnIndex).Value = value; }
        }

        internal RangeClass CellAt(object rowIndex, object columnIndex = null)
        {
            int index = Convert.ToInt32(rowIndex) - 1, width = Areas[0].Width;
            if (columnIndex != null && !(columnIndex is System.Reflection.Missing))
                return Cell(First.X + Convert.ToInt32(columnIndex) - 1, First.Y + index);
            return Cell(First.X + index % width, First.Y + index / width);
        }

        public Application Application { get { return Sheet.Book.App; } }
        public object Cells { get { return this; } }
        public int Column { get { return First.X; } }
        public int Row { get { return First.Y; } }
        public int Count { get { return Points.Count(); } }
        public object Interior { get { return new InteriorClass(this); } }
        public object Validation { get { return new ValidationClass(this); } }
        public object Worksheet { get { return Sheet; } }
        // in points: columns 48 wide, rows 15 high
        public object Left { get { return (First.X - 1) * 48.0; } }
        public object Top { get { return (First.Y - 1) * 15.0; } }

        /// <summary>The cell right of the first; setting it sets that cell's value.</summary>
        public object Next
        {
            get { return Cell(First.X + 1, First.Y); }
            set { Cell(First.X + 1, First.Y).Value = value; }
        }

        public string Text { get { return Sheet.ValueOf(First) ?? ""; } }

        /// <summary>The first cell's value (none where it is empty); setting it sets every cell's, an empty text
        /// empties them.</summary>
        public object Value
        {
            get { return Sheet.ValueOf(First); }
            set
            {
                string text = Convert.ToString(value, CultureInfo.InvariantCulture);
                foreach (Point cell in Points)
                    Sheet.Cell(cell).Value = text == "" ? null : text;
                Sheet.Book.Saved = false;
            }
        }

        public string Address
        {
            get
            {
                return string.Join(",", Areas.Select(a => "$" + WorksheetClass.ColumnName(a.Left) + "$" + a.Top
                    + (a.Width * a.Height > 1 ? ":$" + WorksheetClass.ColumnName(a.Right - 1) + "$" + (a.Bottom - 1) : "")));
            }
        }

        public void Activate() { Select(); }
        public void Select() { Sheet.Selection = this; }
        // scrolls the window to the range: nothing is drawn
        public void Show() { }

        public IEnumerator GetEnumerator() { return Points.Select(p => Cell(p.X, p.Y)).ToArray().GetEnumerator(); }

        internal IEnumerable<CellData> Data { get { return Points.Select(Sheet.Cell); } }

        /// <summary>The rectangle that spans this range's first area and the other's.</summary>
        internal RangeClass Span(RangeClass other) { return new RangeClass(Sheet, new[] { Rectangle.Union(Areas[0], other.Areas[0]) }); }
        internal RangeClass Union(RangeClass other) { return new RangeClass(Sheet, Areas.Concat(other.Areas)); }

        /// <summary>The cells in both ranges; none where they have none in common.</summary>
        internal RangeClass Intersect(RangeClass other)
        {
            Rectangle[] common = Areas.SelectMany(a => other.Areas.Select(b => Rectangle.Intersect(a, b))).Where(r => r.Width > 0 && r.Height > 0).ToArray();
            return common.Length == 0 ? null : new RangeClass(Sheet, common);
        }
    }

    /// <summary>The fill of a range's cells.</summary>
    public class InteriorClass
    {
        readonly RangeClass m_range;

        internal InteriorClass(RangeClass range) { m_range = range; }

        public object Color
        {
            get { return m_range.Data.First().Color; }
            set { foreach (CellData cell in m_range.Data) { cell.Color = value; cell.ColorIndex = null; } }
        }

        public object ColorIndex
        {
            get { return m_range.Data.First().ColorIndex; }
            set { foreach (CellData cell in m_range.Data) { cell.ColorIndex = value; cell.Color = null; } }
        }
    }

    /// <summary>The data validation of a range's cells: the rule that Add or Modify set, until Delete.</summary>
    public class ValidationClass
    {
        internal class Rule
        {
            public object Type, AlertStyle, Operator, Formula1, Formula2;
            public string ErrorTitle, ErrorMessage;
        }

        readonly RangeClass m_range;

        internal ValidationClass(RangeClass range) { m_range = range; }

        public void Add(object Type, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
        {
            var rule = new Rule { Type = Type, AlertStyle = AlertStyle, Operator = Operator, Formula1 = Formula1, Formula2 = Formula2 };
            foreach (CellData cell in m_range.Data)
                cell.Validation = rule;
        }

        public void Modify(object Type = null, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
        {
            Add(Type, AlertStyle, Operator, Formula1, Formula2);
        }

        public void Delete()
        {
            foreach (CellData cell in m_range.Data)
                cell.Validation = null;
        }

        public string ErrorTitle
        {
            get { return Rules.Select(r => r.ErrorTitle).FirstOrDefault(); }
            set { foreach (Rule rule in Rules) rule.ErrorTitle = value; }
        }

        public string ErrorMessage
        {
            get { return Rules.Select(r => r.ErrorMessage).FirstOrDefault(); }
            set { foreach (Rule rule in Rules) rule.ErrorMessage = value; }
        }

        IEnumerable<Rule> Rules { get { return m_range.Data.Select(c => c.Validation).Where(r => r != null).Distinct(); } }
    }

    /// <summary>The workbook's defined names.</summary>
    public class NamesClass : IEnumerable
    {
        readonly WorkbookClass m_book;
        internal readonly List<NameClass> List = new List<NameClass>();

        internal NamesClass(WorkbookClass book) { m_book = book; }

        public int Count { get { return List.Count; } }
        public IEnumerator GetEnumerator() { return List.ToArray().GetEnumerator(); }

        /// <summary>A name by its text or its 1-based number; there being none is an error, as in Excel.</summary>
        public Name Item(object Index)
        {
            NameClass name = Index is string
                ? List.FirstOrDefault(n => string.Equals(n.Name, (string)Index, StringComparison.OrdinalIgnoreCase))
                : List.ElementAtOrDefault(Convert.ToInt32(Index) - 1);
            if (name == null)
                throw new ArgumentException("The workbook has no name " + Index);
            return name;
        }

        /// <summary>Names the cells (a range, or an address), in place of a name of the same text.</summary>
        public Name Add(object Name, object RefersTo)
        {
            List.RemoveAll(n => string.Equals(n.Name, (string)Name, StringComparison.OrdinalIgnoreCase));
            var name = new NameClass(this, (string)Name, RefersTo as RangeClass ?? m_book.Sheet.Parse((string)RefersTo));
            List.Add(name);
            m_book.Saved = false;
            return name;
        }

        internal void Remove(NameClass name)
        {
            List.Remove(name);
            m_book.Saved = false;
        }
    }

    public class NameClass : Name
    {
        readonly NamesClass m_owner;
        internal readonly RangeClass Cells;

        internal NameClass(NamesClass owner, string name, RangeClass cells) { m_owner = owner; Name = name; Cells = cells; }

        public string Name { get; set; }
        public string Comment { get; set; }
        public Range RefersToRange { get { return Cells; } }
        public object RefersToR1C1
        {
            get { return "=" + string.Join(",", Cells.Areas.Select(a => "R" + a.Top + "C" + a.Left + ":R" + (a.Bottom - 1) + "C" + (a.Right - 1))); }
        }
        public void Delete() { m_owner.Remove(this); }
    }

    public class RecentFilesClass : RecentFiles
    {
        internal readonly List<RecentFile> List = new List<RecentFile>();

        public int Count { get { return List.Count; } }
        public RecentFile this[int Index] { get { return List[Index - 1]; } }
    }

    public class RecentFileClass : RecentFile
    {
        readonly RecentFilesClass m_owner;

        internal RecentFileClass(RecentFilesClass owner, string path) { m_owner = owner; Path = path; }

        public string Path { get; private set; }
        public void Delete() { m_owner.List.Remove(this); }
    }
}
