// Stand-in for Microsoft Outlook's type library (Microsoft.Office.Interop.Outlook): the interfaces, events and enums
// that the Office add-in (045) calls (Outlook itself: ApplicationClass.cs). The item
// kinds share the members the add-in calls on each (Attachments, Subject, SaveAs) through OutlookItem.
namespace Microsoft.Office.Interop.Outlook
{
    using System.Collections;
    using Microsoft.Office.Core;

    /// <summary>
    /// Outlook's enum also has olDoc (4) and olHTML (5), which are not defined here.
    /// </summary>
    public enum OlSaveAsType
    {
        olTXT = 0,
        olRTF = 1,
        olTemplate = 2,
        olMSG = 3,
        olVCard = 6,
        olVCal = 7,
        olICal = 8,
        olMHTML = 10,
        olMSGUnicode = 9,
    }

    public interface _Application
    {
        string Version { get; }
        Inspectors Inspectors { get; }
        Explorers Explorers { get; }
        Explorer ActiveExplorer();
        COMAddIns COMAddIns { get; }
        void Quit();
    }

    public delegate void ApplicationEvents_11_QuitEventHandler();

    public interface ApplicationEvents_11_Event
    {
        event ApplicationEvents_11_QuitEventHandler Quit;
    }

    /// <summary>Outlook's application: its members and its events.</summary>
    public interface Application : _Application, ApplicationEvents_11_Event
    {
    }

    public delegate void InspectorsEvents_NewInspectorEventHandler(Inspector Inspector);
    public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);

    public interface Inspectors : IEnumerable
    {
        int Count { get; }
        event InspectorsEvents_NewInspectorEventHandler NewInspector;
    }

    public interface Explorers : IEnumerable
    {
        int Count { get; }
        event ExplorersEvents_NewExplorerEventHandler NewExplorer;
    }

    public delegate void InspectorEvents_10_CloseEventHandler();
    public delegate void InspectorEvents_10_ActivateEventHandler();
    public delegate void ExplorerEvents_10_CloseEventHandler();
    public delegate void ExplorerEvents_10_SelectionChangeEventHandler();

    public interface Inspector
    {
        object CurrentItem { get; }
        object WordEditor { get; }
        CommandBars CommandBars { get; }
    }

    /// <summary>An inspector window with its events.</summary>
    public interface InspectorClass : Inspector
    {
        event InspectorEvents_10_CloseEventHandler InspectorEvents_10_Event_Close;
        event InspectorEvents_10_ActivateEventHandler InspectorEvents_10_Event_Activate;
    }

    public interface Selection : IEnumerable
    {
        int Count { get; }
        object this[object Index] { get; }
    }

    public interface Explorer
    {
        Selection Selection { get; }
        CommandBars CommandBars { get; }
    }

    /// <summary>An explorer window with its events.</summary>
    public interface ExplorerClass : Explorer
    {
        event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event_Close;
        event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;
    }

    public interface Attachment
    {
        string DisplayName { get; set; }
        string FileName { get; }
        void SaveAsFile(string Path);
    }

    public interface Attachments : IEnumerable
    {
        int Count { get; }
        Attachment this[object Index] { get; }
        Attachment Add(object Source, object Type, object Position, object DisplayName);
    }

    /// <summary>What the add-in calls on any kind of item.</summary>
    public interface OutlookItem
    {
        Attachments Attachments { get; }
        string Subject { get; set; }
        void SaveAs(string Path, object Type);
    }

    /// <summary>
    /// In Outlook's library, MailItem and the other item interfaces do not derive from a shared
    /// interface: each declares its own Attachments, Subject and SaveAs.
    /// </summary>
    public interface MailItem : OutlookItem { }
    public interface AppointmentItem : OutlookItem { }
    public interface ContactItem : OutlookItem { }
    public interface DistListItem : OutlookItem { }
    public interface DocumentItem : OutlookItem { }
    public interface JournalItem : OutlookItem { }
    public interface MeetingItem : OutlookItem { }
    public interface PostItem : OutlookItem { }
    public interface RemoteItem : OutlookItem { }
    public interface ReportItem : OutlookItem { }
    public interface SharingItem : OutlookItem { }
    public interface StorageItem : OutlookItem { }
    public interface TaskItem : OutlookItem { }
    public interface TaskRequestItem : OutlookItem { }
    public interface TaskRequestAcceptItem : OutlookItem { }
    public interface TaskRequestDeclineItem : OutlookItem { }
    public interface TaskRequestUpdateItem : OutlookItem { }
    public interface NoteItem : OutlookItem { }
}
