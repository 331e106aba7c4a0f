// Stand-in for the Word automation interfaces (Office primary interop assembly, not served): the interfaces, events
// and enumerations that the application linker (044) and the Office add-in (045) call. Word itself cannot be had:
// ApplicationClass.cs beside this is its plain stand-in. Members whose results the linker goes on using late-bound
// are typed object, as Word's automation hands them back. Optional parameters let Visual Basic callers leave them out.
using System.Collections;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public enum WdAlertLevel
    {
        wdAlertsNone = 0,
        wdAlertsMessageBox = -2,
        wdAlertsAll = -1,
    }

    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatTemplate = 1,
        wdFormatText = 2,
        wdFormatRTF = 6,
        wdFormatWebArchive = 9,
        wdFormatXML = 11,
        wdFormatXMLDocument = 12,
        wdFormatXMLDocumentMacroEnabled = 13,
        wdFormatXMLTemplate = 14,
        wdFormatXMLTemplateMacroEnabled = 15,
        wdFormatPDF = 17,
        wdFormatXPS = 18,
        wdFormatFlatXML = 19,
    }

    /// <summary>
    /// Bulleted lists (wdListBullet) and picture bullets have no member here, unlike Word's
    /// WdListType, so only numbered or unnumbered kinds can be named.
    /// </summary>
    public enum WdListType { wdListNoNumbering = 0, wdListListNumOnly = 1, wdListSimpleNumbering = 3, wdListOutlineNumbering = 4, wdListMixedNumbering = 5 }
    /// <summary>
    /// Here wdSelectionColumn is 5 and wdSelectionRow is 6; in Word's WdSelectionType they are 4
    /// and 5, with 6 being wdSelectionBlock, and wdNoSelection, frame and shape kinds have no
    /// member here.
    /// </summary>
    public enum WdSelectionType { wdSelectionIP = 1, wdSelectionNormal = 2, wdSelectionColumn = 5, wdSelectionRow = 6 }
    /// <summary>
    /// Only wdCharacter is defined; Word's WdUnits also has words, sentences, paragraphs, lines and
    /// other units.
    /// </summary>
    public enum WdUnits { wdCharacter = 1 }
    public enum WdReplace { wdReplaceNone = 0, wdReplaceOne = 1, wdReplaceAll = 2 }

    public delegate void ApplicationEvents4_DocumentBeforeSaveEventHandler(Document Doc, ref bool SaveAsUI, ref bool Cancel);
    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);
    public delegate void ApplicationEvents4_WindowActivateEventHandler(Document Doc, Window Wn);
    public delegate void ApplicationEvents4_QuitEventHandler();

    public interface ApplicationEvents4_Event
    {
        event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;
        event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        event ApplicationEvents4_WindowActivateEventHandler WindowActivate;
        event ApplicationEvents4_QuitEventHandler Quit;
    }

    public interface _Application
    {
        string Version { get; }
        bool Visible { get; set; }
        WdAlertLevel DisplayAlerts { get; set; }
        string DefaultSaveFormat { get; }
        int BackgroundSavingStatus { get; }
        Documents Documents { get; }
        Document ActiveDocument { get; }
        object ActiveWindow { get; }
        Selection Selection { get; }
        COMAddIns COMAddIns { get; }
        CommandBars CommandBars { get; }
        void Quit(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument);
        void Quit();
    }

    /// <summary>Word's application: its members and its events (Quit as a method is _Application's).</summary>
    public interface Application : _Application, ApplicationEvents4_Event
    {
    }

    public interface Documents : IEnumerable
    {
        int Count { get; }
        Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible);
        Document Open(ref object FileName, [Optional] ref object ConfirmConversions, [Optional] ref object ReadOnly, [Optional] ref object AddToRecentFiles,
                      [Optional] ref object PasswordDocument, [Optional] ref object PasswordTemplate, [Optional] ref object Revert, [Optional] ref object WritePasswordDocument,
                      [Optional] ref object WritePasswordTemplate, [Optional] ref object Format, [Optional] ref object Encoding, [Optional] ref object Visible,
                      [Optional] ref object OpenAndRepair, [Optional] ref object DocumentDirection, [Optional] ref object NoEncodingDialog, [Optional] ref object XMLTransform);
    }

    public interface _Document
    {
        Application Application { get; }
        string FullName { get; }
        string Name { get; }
        string Path { get; }
        bool ReadOnly { get; }
        bool ReadOnlyRecommended { get; }
        int SaveFormat { get; }
        bool Saved { get; set; }
        Window ActiveWindow { get; }
        InlineShapes InlineShapes { get; }
        dynamic CustomDocumentProperties { get; }
        void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);
        void SaveAs2(ref object FileName, ref object FileFormat);
    }

    public interface Document : _Document
    {
        Bookmarks Bookmarks { get; }
        object Comments { get; }
        Range Range(object Start = null, object End = null);
        void Save();
        void SaveAs(object fileName = null);
    }

    public interface Window
    {
        bool Visible { get; set; }
        /// <summary>
        /// Read-only here, whereas Word's Window.Caption can also be set.
        /// </summary>
        string Caption { get; }
        object Selection { get; }
    }

    public interface Selection
    {
        Range Range { get; }
        string Text { get; set; }
        WdSelectionType Type { get; }
    }

    public interface Bookmarks : IEnumerable
    {
        int Count { get; }
        Bookmark Add(string Name, object Range = null);
        bool Exists(string Name);
        Bookmark Item(object index);
    }

    public interface Bookmark
    {
        string Name { get; }
        Range Range { get; }
        void Delete();
    }

    public interface Range
    {
        Application Application { get; }
        object Cells { get; }
        object Comments { get; }
        Document Document { get; }
        int End { get; set; }
        object Find { get; }
        Hyperlinks Hyperlinks { get; }
        object ListFormat { get; }
        Paragraphs Paragraphs { get; }
        object Rows { get; }
        int Start { get; set; }
        string Text { get; set; }
        void Copy();
        void Cut();
        void Paste();
        bool InRange(Range range);
        void InsertAfter(string text);
        void InsertBefore(string text);
        void Select();
    }

    /// <summary>
    /// No members here; Word's Hyperlink has members such as Address, SubAddress and TextToDisplay.
    /// </summary>
    public interface Hyperlink
    {
    }

    public interface Hyperlinks
    {
        Hyperlink Add(object Anchor, ref object Address, ref object SubAddress, ref object ScreenTip, ref object TextToDisplay, ref object Target);
    }

    public interface Paragraphs : IEnumerable
    {
        int Count { get; }
        Paragraph First { get; }
        Paragraph Last { get; }
        Paragraph Item(int index);
    }

    public interface Paragraph
    {
        Range Range { get; }
        Paragraph Next(object count = null);
    }

    public interface Comment
    {
        string Author { get; set; }
        string Initial { get; set; }
        Range Range { get; }
        bool ShowTip { get; set; }
        void Delete();
    }

    public interface Row
    {
        object Cells { get; }
    }

    public interface Cell
    {
        Range Range { get; }
    }

    public interface InlineShape
    {
    }

    public interface InlineShapes
    {
        InlineShape AddPicture(string FileName, ref object LinkToFile, ref object SaveWithDocument, ref object Range);
        InlineShape AddOLEObject(ref object ClassType, ref object FileName, ref object LinkToFile, ref object DisplayAsIcon,
                                 ref object IconFileName, ref object IconIndex, ref object IconLabel, ref object Range);
    }
}
