// Stand-in for Microsoft Project's type library (Microsoft.Office.Interop.MSProject): the interfaces, events and
// enums that the Office add-in (045) calls (Project itself: ApplicationClass.cs).
namespace Microsoft.Office.Interop.MSProject
{
    using System.Collections;
    using Microsoft.Office.Core;

    public enum PjSaveType
    {
        pjDoNotSave = 0,
        pjSave = 1,
        pjPromptSave = 2,
    }

    public enum PjFileFormat
    {
        pjMPP = 0,
    }

    public enum PjDocExportType
    {
        pjPDF = 0,
        pjXPS = 1,
    }

    public interface EventInfo
    {
        bool Cancel { get; set; }
    }

    public delegate void _EProjectApp2_ProjectBeforeSaveEventHandler(Project pj, bool SaveAsUi, ref bool Cancel);
    public delegate void _EProjectApp2_ProjectBeforeCloseEventHandler(Project pj, ref bool Cancel);
    public delegate void _EProjectApp2_WindowActivateEventHandler(Window activatedWindow);
    public delegate void _EProjectApp2_ApplicationBeforeCloseEventHandler(EventInfo Info);

    public interface _EProjectApp2_Event
    {
        event _EProjectApp2_ProjectBeforeSaveEventHandler ProjectBeforeSave;
        event _EProjectApp2_ProjectBeforeCloseEventHandler ProjectBeforeClose;
        event _EProjectApp2_WindowActivateEventHandler WindowActivate;
        event _EProjectApp2_ApplicationBeforeCloseEventHandler ApplicationBeforeClose;
    }

    public interface _MSProject
    {
        string Version { get; }
        string Caption { get; set; }
        bool Visible { get; set; }
        bool DisplayAlerts { get; set; }
        Projects Projects { get; }
        Project ActiveProject { get; }
        Window ActiveWindow { get; }
        COMAddIns COMAddIns { get; }
        CommandBars CommandBars { get; }
        /// <summary>
        /// Project's FileOpenEx takes many more arguments after these two, all optional; here only
        /// Name and ReadOnly exist, and callers must pass both.
        /// </summary>
        bool FileOpenEx(object Name, object ReadOnly);
        bool FileCloseEx(PjSaveType Save, object NoAuto, object CheckIn);
        bool DocumentExport(string FileName, PjDocExportType FileType);
        bool FileSave();
        void Quit();
    }

    /// <summary>Project's application: its members and its events.</summary>
    public interface Application : _MSProject, _EProjectApp2_Event
    {
    }

    public interface Projects : IEnumerable
    {
        int Count { get; }
        Project this[object Index] { get; }
        Project Add(object DisplayProjectInfo, object Template, object FileNewDialog);
    }

    public interface Project
    {
        string FullName { get; }
        string Name { get; }
        string Path { get; }
        bool ReadOnly { get; }
        bool Saved { get; set; }
        Windows Windows { get; }
        void Activate();
        /// <summary>
        /// In Project's library every argument after Name is optional; here all fifteen must be
        /// given.
        /// </summary>
        void SaveAs(string Name, PjFileFormat Format, object Backup, object ReadOnly, object TaskInformation, object Filtered,
                    object Table, object UserID, object DatabasePassWord, object FormatID, object Map, object Password,
                    object WriteResPassword, object ClearBaseline, object ClearActuals);
    }

    public interface Windows : IEnumerable
    {
        int Count { get; }
        Window this[object Index] { get; }
    }

    public interface Window
    {
        bool Visible { get; set; }
        void Activate();
        void Close();
    }
}
