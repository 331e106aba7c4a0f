using System;

namespace DmsApi
{
    /// <summary>
    /// Use leaveCheckedOut to chose result value in close dialog
    /// </summary>
    public enum CloseDialogResult
    {
        Cancel,
        Checkin,
        Free,
        UpdateServerCopy,
        Failed,
        LeaveCheckedOut
    }

    [FlagsAttribute]
    public enum CloseDocumentMode
    {
        ForceCheckin=0,
        ForceLeaveCopy=1,
        ForceSilent=2,
        Default=3
    }

    public enum DmsDialogResult
    {
        OK,
        Cancel,
        FromDisk,
        Failed,
        NotConnected,
        //This is used when a system can't find the file locally, 
        //so "SelectDocument" or "SelectFolder" dialog is not shown and  
        //the processing is to be deferred until later. This is possible 
        //in MicroStation after application was reopened. The settings 
        //with the local file being checked out can be restored after the 
        //"Select  Document" or "Select Folder" dialog.  
        Deferred
    }
    [FlagsAttribute]
    public enum DocumentStates
    {
        Undefined = 0,
        In = 0x1,
        CheckedOut = 0x2,
        CopiedOut = 0x4,
        Exported = 0x8,
        Going = 0x10,
        Shared = 0x20,
        Locked = 0x40,
        ReadOnlyAccess = 0x80,
        FinalStatus = 0x100,
        NoAccess = 0x200,
        Version = 0x400,
        CopyUpToDate = 0x800,
        LocallyModified = 0x1000
    };
    public enum DocumentUsageType
    {
        NotUsed,
        UsedForRead,
        UsedForWrite
    };

    [FlagsAttribute]
    public enum OpenDocumentMode
    {
        Default = 0,
        ReadOnly = 0x1,
        ReadWrite = 0x2,
        RefreshCopy = 0x4,
        NoReferencesFetch = 0x8,
        NoFetchIfOpened = 0x10,
        NoUpdateReferenceVersionsOnFetch = 0x20,
        NoProgressOnFetch = 0x40
    }

    public delegate void OperationEventHandler(object sender, OperationContext e);

    public enum ReferenceTypes
    {
        None = 0,
        Attachment = 1,
        Overlay = 2,
        Image = 3,
        DWF_Underlay = 4,
        DGN_Underlay = 5,
        Datalink = 6,
        Sheet = 7,
        AttachmentShort = 8,
        AttachmentDepth1 = 9,
        OverlayShort = 10
    }

    [FlagsAttribute]
    public enum UpdateDocumentFlags
    {
        Default = 0,
        DoNotFetchReferences = 0x1,
        NoProgressBarOnFetch = 0x2,
        NoUpdateReferenceVersionsOnFetch = 0x3
    }
}
