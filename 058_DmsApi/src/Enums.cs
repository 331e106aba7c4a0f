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
        Default=3,
        // Members callers name that no first-commit member is, each with a value of its own
        Free = 4,
        CloseAndFree = 8,
        CloseAndReleaseFromLockServer = 16,
        CommitPendingChanges = 32,
        CloseWithRevert = 64,
        KeepStorageCheckout = 128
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
        Deferred,
        // Members callers name that no first-commit member is, each with a value of its own
        SecondaryButtonClicked = 7,
        SwitchToDropbox = 10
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
        NoProgressOnFetch = 0x40,
        // Members callers name that no first-commit member is, each with a value of its own
        CopyReadOnly = 0x80,
        Browse = 0x100,
        ForReference = 0x200,
        Attach = 0x400,
        GET_ATTACH = 0x800,
        Instance = 0x2000,
        ReadWriteNoSync = 0x4000,
        ReadWriteFreeIfCheckedOutByMe = 0x8000,
        Detach = 0x10000,
        CheckConsistency = 0x20000,
        Transient = 0x40000,
        ThrowIfDocumentAlreadyOpen = 0x80000,
        dmOpenNautolink = 0x100000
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
        OverlayShort = 10,
        // Members callers name that no first-commit member is, each with a value of its own
        Direct = 11,
        FILE_RELATIVE = 12,
        Reference = 13,
        Drawing = 14,
        StrongReference = 15,
        Proxy = 16,
        LOCATE = 17,
        OdReferenceUser = 18,
        OdReferenceDS = 19
    }

    [FlagsAttribute]
    public enum UpdateDocumentFlags
    {
        Default = 0,
        DoNotFetchReferences = 0x1,
        NoProgressBarOnFetch = 0x2,
        NoUpdateReferenceVersionsOnFetch = 0x3,
        // Members callers name that no first-commit member is, each with a value of its own
        All = 0x10,
        Copy = 0x20,
        DownloadFile = 0x40,
        CheckFileChanges = 0x80,
        DoNotForceRefresh = 0x100,
        DisplayDialog = 0x200,
        NoLock = 0x1000,
        Force = 0x2000,
        GETWRITE = 0x10000,
        MakeWritable = 0x20000,
        SetReadOnly = 0x40000
    }
}
