using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;

namespace PWOfficeAddInImpl.Tests
{
    // Excel as the add-in sees it: workbooks open over plain files; its File > Open button is enabled.
    class ExcelApp : Application, Workbooks, CommandBars, CommandBar, CommandBarButton
    {
        public readonly List<Book> Open = new List<Book>();
        public string Version { get { return "15.0.4420"; } }
        public string Caption { get; set; }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public bool EnableEvents { get; set; }
        public bool Ready { get { return true; } }
        public XlFileFormat DefaultSaveFormat { get { return XlFileFormat.xlOpenXMLWorkbook; } }
        public XlWindowState WindowState { get; set; }
        public Workbooks Workbooks { get { return this; } }
        public Workbook ActiveWorkbook { get { return Open.Count == 0 ? null : Open[Open.Count - 1]; } }
        public object ActiveSheet { get { return null; } }
        public Range ActiveCell { get { return null; } }
        public object ActiveWindow { get { return null; } }
        public object Selection { get { return null; } }
        public RecentFiles RecentFiles { get { return null; } }
        public COMAddIns COMAddIns { get { return null; } }
        public CommandBars CommandBars { get { return this; } }
        public FileDialogs FileDialog { get { return null; } }
        public Range Range(object cell1, object cell2 = null) { return null; }
        public Range Intersect(object arg1, object arg2) { return null; }
        public Range Union(object arg1, object arg2) { return null; }
        public void Quit() { }
        public event AppEvents_WorkbookBeforeSaveEventHandler WorkbookBeforeSave;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WindowActivateEventHandler WindowActivate;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_WorkbookDeactivateEventHandler WorkbookDeactivate;

        // Workbooks
        public int Count { get { return Open.Count; } }
        Workbook Workbooks.this[object Index] { get { return Open[(int)Index - 1]; } }
        Workbook Workbooks.get_Item(object Index) { return Open[(int)Index - 1]; }
        Workbook Workbooks.Open(string Filename, object UpdateLinks, object ReadOnly, object Format, object Password,
            object WriteResPassword, object IgnoreReadOnlyRecommended, object Origin, object Delimiter, object Editable,
            object Notify, object Converter, object AddToMru, object Local, object CorruptLoad)
        {
            var book = new Book(this, Filename, ReadOnly is bool && (bool)ReadOnly);
            Open.Add(book);
            return book;
        }
        public IEnumerator GetEnumerator() { return Open.ToArray().GetEnumerator(); }

        // the menu bar and its File > Open button
        CommandBar CommandBars.this[object Index] { get { return this; } }
        public CommandBarControls Controls { get { return null; } }
        public CommandBarControl FindControl(object Type, object Id, object Tag, object Visible, object Recursive) { return this; }
        public bool Enabled { get { return true; } set { } }
        string CommandBarControl.Caption { get; set; }
        string CommandBarControl.Tag { get; set; }
        public void Execute() { }
        public void Delete(object Temporary) { }
        public event _CommandBarButtonEvents_ClickEventHandler Click;
    }

    class Book : Workbook, Windows, Window
    {
        readonly ExcelApp m_app;
        public Book(ExcelApp app, string fullName, bool readOnly) { m_app = app; FullName = fullName; ReadOnly = readOnly; }
        public Application Application { get { return m_app; } }
        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public string CodeName { get { return "ThisWorkbook"; } }
        public object Names { get { return null; } }
        public bool ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public bool Final { get; set; }
        public Windows Windows { get { return this; } }
        public void Activate() { }
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null) { m_app.Open.Remove(this); }
        public void Save() { }
        public void SaveAs(object Filename = null) { }
        public void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword, object ReadOnlyRecommended,
            object CreateBackup, XlSaveAsAccessMode AccessMode, object ConflictResolution, object AddToMru,
            object TextCodepage, object TextVisualLayout, object Local) { }

        // its one window
        public int Count { get { return 1; } }
        public Window this[object Index] { get { return this; } }
        public IEnumerator GetEnumerator() { return new[] { this }.GetEnumerator(); }
        public bool Visible { get; set; }
        object Window.Activate() { return true; }
    }
}
