// Stand-in for the Excel automation interfaces (Office primary interop assembly, not served): the interfaces, events
// and enumerations that the application linker (044) and the Office add-in (045) call (Excel itself: ApplicationClass.cs);
// members whose results the linker goes on using late-bound are typed object, as Excel's automation hands them back.
// Optional parameters let Visual Basic callers leave them out.
using System.Collections;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat
    {
        xlAddIn8 = 18,
        xlCSV = 6,
        xlCSVMac = 22,
        xlCSVMSDOS = 24,
        xlCurrentPlatformText = -4158,
        xlDIF = 9,
        xlExcel7 = 39,
        xlExcel8 = 56,
        xlExcel12 = 50,
        xlOpenXMLAddIn = 55,
        xlOpenXMLTemplate = 54,
        xlOpenXMLTemplateMacroEnabled = 53,
        xlOpenXMLWorkbook = 51,
        xlOpenXMLWorkbookMacroEnabled = 52,
        xlSYLK = 2,
        xlTemplate8 = 17,
        xlTextMac = 19,
        xlTextMSDOS = 21,
        xlTextPrinter = 36,
        xlUnicodeText = 42,
        xlWebArchive = 45,
        xlXMLSpreadsheet = 46,
    }

    public enum XlSaveAsAccessMode
    {
        xlNoChange = 1,
        xlShared = 2,
        xlExclusive = 3,
    }

    /// <summary>
    /// These enumerations hold one member each in this stub, while Excel's own enumerations have
    /// many more; the values given here are the ones Excel uses for these members.
    /// </summary>
    public enum XlFormatConditionOperator { xlEqual = 3 }
    public enum XlDVType { xlValidateCustom = 7 }
    public enum XlDVAlertStyle { xlValidAlertStop = 1 }
    public enum XlWindowState { xlMinimized = -4140 }

    public delegate void AppEvents_WorkbookBeforeSaveEventHandler(Workbook Wb, bool SaveAsUI, ref bool Cancel);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_WindowActivateEventHandler(Workbook Wb, Window Wn);
    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookDeactivateEventHandler(Workbook Wb);

    public interface AppEvents_Event
    {
        event AppEvents_WorkbookBeforeSaveEventHandler WorkbookBeforeSave;
        event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        event AppEvents_WindowActivateEventHandler WindowActivate;
        event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        event AppEvents_WorkbookDeactivateEventHandler WorkbookDeactivate;
    }

    public interface _Application
    {
        string Version { get; }
        string Caption { get; set; }
        bool Visible { get; set; }
        bool DisplayAlerts { get; set; }
        bool EnableEvents { get; set; }
        bool Ready { get; }
        XlFileFormat DefaultSaveFormat { get; }
        XlWindowState WindowState { get; set; }
        Workbooks Workbooks { get; }
        Workbook ActiveWorkbook { get; }
        object ActiveSheet { get; }
        Range ActiveCell { get; }
        object ActiveWindow { get; }
        object Selection { get; }
        RecentFiles RecentFiles { get; }
        COMAddIns COMAddIns { get; }
        CommandBars CommandBars { get; }
        Range Range(object cell1, object cell2 = null);
        Range Intersect(object arg1, object arg2);
        Range Union(object arg1, object arg2);
        void Quit();
    }

    /// <summary>Excel's application: its members and its events.</summary>
    public interface Application : _Application, AppEvents_Event
    {
        FileDialogs FileDialog { get; }
    }

    public interface FileDialogs
    {
        FileDialog this[MsoFileDialogType fileDialogType] { get; }
    }

    public interface Workbooks : IEnumerable
    {
        int Count { get; }
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Workbook this[object Index] { get; }
        Workbook get_Item(object Index);
        Workbook Open(string Filename, [Optional] object UpdateLinks, [Optional] object ReadOnly, [Optional] object Format, [Optional] object Password,
                      [Optional] object WriteResPassword, [Optional] object IgnoreReadOnlyRecommended, [Optional] object Origin, [Optional] object Delimiter,
                      [Optional] object Editable, [Optional] object Notify, [Optional] object Converter, [Optional] object AddToMru, [Optional] object Local,
                      [Optional] object CorruptLoad);
    }

    public interface _Workbook
    {
        Application Application { get; }
        string FullName { get; }
        string Name { get; }
        string Path { get; }
        string CodeName { get; }
        object Names { get; }
        bool ReadOnly { get; }
        bool Saved { get; set; }
        bool Final { get; set; }
        Windows Windows { get; }
        void Activate();
        /// <summary>
        /// An argument left out reaches the stub as null, whereas Excel's interop marks these
        /// parameters optional, so a left-out argument arrives as a missing value instead.
        /// </summary>
        void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null);
        void Save();
        void SaveAs(object Filename = null);
        /// <summary>
        /// This overload needs every argument, while in Excel's interop each parameter of SaveAs is
        /// optional and AccessMode defaults to xlNoChange; here, only the overload above lets a
        /// caller give the file name alone.
        /// </summary>
        void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword, object ReadOnlyRecommended,
                    object CreateBackup, XlSaveAsAccessMode AccessMode, object ConflictResolution, object AddToMru,
                    object TextCodepage, object TextVisualLayout, object Local);
    }

    public interface Workbook : _Workbook
    {
    }

    public interface Windows : IEnumerable
    {
        int Count { get; }
        Window this[object Index] { get; }
    }

    public interface Window
    {
        bool Visible { get; set; }
        object Activate();
    }

    public interface Range : IEnumerable
    {
        object this[object rowIndex, object columnIndex = null] { get; set; }
        string Address { get; }
        Application Application { get; }
        object Cells { get; }
        int Column { get; }
        object Interior { get; }
        object Left { get; }
        object Next { get; }
        int Row { get; }
        string Text { get; }
        object Top { get; }
        object Validation { get; }
        object Value { get; set; }
        object Worksheet { get; }
        void Activate();
        void Select();
        void Show();
    }

    public interface Name
    {
        string Comment { get; set; }
        string Name { get; set; }
        Range RefersToRange { get; }
        object RefersToR1C1 { get; }
        void Delete();
    }

    public interface RecentFile
    {
        string Path { get; }
        void Delete();
    }

    public interface RecentFiles
    {
        int Count { get; }
        RecentFile this[int Index] { get; }
    }

    public interface _Worksheet
    {
        Shapes Shapes { get; }
    }

    public interface Shape
    {
        void ScaleHeight(float Factor, MsoTriState RelativeToOriginalSize, object Scale);
        void ScaleWidth(float Factor, MsoTriState RelativeToOriginalSize, object Scale);
    }

    public interface Shapes
    {
        Shape AddPicture(string Filename, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width, float Height);
        Shape AddOLEObject(object ClassType, object Filename, object Link, object DisplayAsIcon, object IconFileName, object IconIndex,
                           object IconLabel, object Left, object Top, object Width, object Height);
    }
}
