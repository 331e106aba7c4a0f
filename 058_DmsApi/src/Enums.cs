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
        LeaveCheckedOut,
        // Other forms of the members above, as the callers write them
        CheckInCancelled = Cancel
    }

    [FlagsAttribute]
    public enum CloseDocumentMode
    {
        ForceCheckin=0,
        ForceLeaveCopy=1,
        ForceSilent=2,
        Default=3,
        // Other forms of the members above, as the callers write them
        Free = ForceCheckin,
        CloseAndFree = ForceCheckin,
        CloseAndReleaseFromLockServer = ForceCheckin,
        CommitPendingChanges = ForceCheckin,
        CloseWithRevert = ForceSilent,
        KeepStorageCheckout = ForceLeaveCopy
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
        // Other forms of the members above, as the callers write them
        Ok = OK,
        DmsDialogOk = OK,
        DmsDialogResult_Ok = OK,
        DMS_DLG_OK = OK,
        DMS_DLG_CANCELLED = Cancel,
        RESULT_CANCEL = Cancel,
        Error = Failed,
        SecondaryButtonClicked = Failed,
        DefaultFileDialog = FromDisk,
        DMS_DLG_BROWSE = FromDisk,
        SwitchToDropbox = FromDisk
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
        UsedForWrite,
        // Other forms of the members above, as the callers write them
        UsedByPartner = UsedForWrite,
        InUseByPartner = UsedForWrite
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
        // Other forms of the members above, as the callers write them
        Read = ReadOnly,
        OpenForReadOnly = ReadOnly,
        OpenMode_ReadOnly = ReadOnly,
        OpenDocumentForceReadOnly = ReadOnly,
        CopyReadOnly = ReadOnly,
        Browse = ReadOnly,
        ForReference = ReadOnly,
        Attach = ReadOnly,
        GET_ATTACH = ReadOnly,
        Write = ReadWrite,
        Edit = ReadWrite,
        RW = ReadWrite,
        OpenForWrite = ReadWrite,
        Instance = ReadWrite,
        ReadWriteNoSync = ReadWrite,
        ReadWriteFreeIfCheckedOutByMe = ReadWrite,
        Detach = Default,
        CheckConsistency = Default,
        Transient = Default,
        ThrowIfDocumentAlreadyOpen = Default,
        dmOpenNautolink = Default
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
        // Other forms of the members above, as the callers write them
        Direct = Attachment,
        FILE_RELATIVE = Attachment,
        Reference = Attachment,
        Drawing = Attachment,
        StrongReference = Attachment,
        Proxy = Overlay,
        LOCATE = Overlay,
        OdReferenceUser = Datalink,
        OdReferenceDS = Datalink
    }

    [FlagsAttribute]
    public enum UpdateDocumentFlags
    {
        Default = 0,
        DoNotFetchReferences = 0x1,
        NoProgressBarOnFetch = 0x2,
        NoUpdateReferenceVersionsOnFetch = 0x3,
        // Other forms of the members above, as the callers write them
        None = Default,
        NONE = Default,
        All = Default,
        Copy = Default,
        DownloadFile = Default,
        CheckFileChanges = Default,
        DoNotForceRefresh = Default,
        DisplayDialog = Default,
        SilentUpdate = Default,
        OdUpdateSilent = Default,
        NoLock = Default,
        Force = Default,
        ForceUpdate = Default,
        OdOverwriteSilent = Default,
        GETWRITE = Default,
        MakeWritable = Default,
        SetReadOnly = Default
    }
}
