// Stand-in for Microsoft PowerPoint's type library (Microsoft.Office.Interop.PowerPoint): the interfaces, events and
// enums that the Office add-in (045) calls (PowerPoint itself: ApplicationClass.cs).
namespace Microsoft.Office.Interop.PowerPoint
{
    using System.Collections;
    using Microsoft.Office.Core;

    public delegate void EApplication_PresentationBeforeSaveEventHandler(Presentation Pres, ref bool Cancel);
    public delegate void EApplication_PresentationSaveEventHandler(Presentation Pres);
    public delegate void EApplication_PresentationCloseEventHandler(Presentation Pres);

    public interface EApplication_Event
    {
        event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;
        event EApplication_PresentationSaveEventHandler PresentationSave;
        event EApplication_PresentationCloseEventHandler PresentationClose;
    }

    public interface _Application
    {
        string Version { get; }
        MsoTriState Visible { get; set; }
        Presentations Presentations { get; }
        Presentation ActivePresentation { get; }
        COMAddIns COMAddIns { get; }
        CommandBars CommandBars { get; }
        void Quit();
    }

    /// <summary>PowerPoint's application: its members and its events.</summary>
    public interface Application : _Application, EApplication_Event
    {
    }

    public interface Presentations : IEnumerable
    {
        int Count { get; }
        /// <summary>
        /// PowerPoint's Open gives ReadOnly, Untitled and WithWindow default values; here all four
        /// arguments are required.
        /// </summary>
        Presentation Open(string FileName, MsoTriState ReadOnly, MsoTriState Untitled, MsoTriState WithWindow);
    }

    public interface Presentation
    {
        string FullName { get; }
        string Name { get; }
        string Path { get; }
        MsoTriState ReadOnly { get; }
        MsoTriState Saved { get; set; }
        void Save();
        void Close();
    }
}
