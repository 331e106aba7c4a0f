// Stand-in for Microsoft Visio's type library (Microsoft.Office.Interop.Visio): the interfaces, events and enums that
// the Office add-in (045) calls (Visio itself: ApplicationClass.cs).
namespace Microsoft.Office.Interop.Visio
{
    using System.Collections;
    using Microsoft.Office.Core;

    public enum VisOpenSaveArgs
    {
        /// <summary>
        /// Only the read-only flag is defined here; Visio's VisOpenSaveArgs also holds other flags,
        /// such as visOpenCopy and visOpenDocked, that OpenEx can combine with it.
        /// </summary>
        visOpenRO = 2,
    }

    public delegate void EApplication_BeforeDocumentSaveEventHandler(Document doc);
    public delegate void EApplication_BeforeDocumentSaveAsEventHandler(Document doc);
    public delegate void EApplication_BeforeDocumentCloseEventHandler(Document doc);
    public delegate void EApplication_WindowActivatedEventHandler(Window Window);

    public interface EApplication_Event
    {
        event EApplication_BeforeDocumentSaveEventHandler BeforeDocumentSave;
        event EApplication_BeforeDocumentSaveAsEventHandler BeforeDocumentSaveAs;
        event EApplication_BeforeDocumentCloseEventHandler BeforeDocumentClose;
        event EApplication_WindowActivatedEventHandler WindowActivated;
    }

    public interface IVApplication
    {
        string Version { get; }
        bool Visible { get; set; }
        short AlertResponse { get; set; }
        Documents Documents { get; }
        Document ActiveDocument { get; }
        Page ActivePage { get; }
        Window Window { get; }
        Windows Windows { get; }
        COMAddIns COMAddIns { get; }
        CommandBars CommandBars { get; }
        void Quit();
    }

    /// <summary>Visio's application: its members and its events.</summary>
    public interface Application : IVApplication, EApplication_Event
    {
    }

    public interface Documents : IEnumerable
    {
        short Count { get; }
        Document this[object Index] { get; }
        Document OpenEx(string FileName, short Flags);
    }

    public interface Document
    {
        string FullName { get; }
        string Name { get; }
        string Path { get; }
        short ReadOnly { get; }
        bool Saved { get; set; }
        Pages Pages { get; }
        short SaveAs(string FileName);
        void Save();
        void Close();
    }

    public interface Pages
    {
        short Count { get; }
        Page this[object Index] { get; }
    }

    public interface Page
    {
        void Export(string FileName);
        /// <summary>
        /// Typed object here, whereas Visio's Import and InsertFromFile return the Shape they add
        /// to the page.
        /// </summary>
        object Import(string FileName);
        object InsertFromFile(string FileName, short Flags);
    }

    public interface Windows : IEnumerable
    {
        short Count { get; }
        Window this[short Index] { get; }
    }

    public interface Window
    {
        string Caption { get; set; }
        bool Visible { get; set; }
        Document Document { get; }
        void Activate();
    }
}
