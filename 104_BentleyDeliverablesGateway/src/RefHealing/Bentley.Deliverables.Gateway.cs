namespace Bentley.Deliverables.Gateway.RefHealing
{
    using System;
    using System.Runtime.InteropServices;
    using ProjectWise;
    using ProjectWise.Document;

    /// <summary>
    /// Information about a single reference attachment.
    /// </summary>
    public struct NetReferenceInfo
    {
        /// <summary>
        /// Element ID in master file.
        /// </summary>
        public ulong refElemId;

        /// <summary>
        /// Model ID in the master file
        /// </summary>
        public int masterModelId;

        /// <summary>
        /// GUID of document containig referenced file.
        /// </summary>
        public Guid refDocGuid;

        /// <summary>
        /// Model ID in referenced file.
        /// </summary>
        public int refModelId;

        /// <summary>
        /// Type of referenced file
        /// </summary>
        public FileType refType;

        /// <summary>
        /// Indication of nesting level.
        /// </summary>
        public int nestDepth;

        /// <summary>
        /// Collection of ReferenceIndoFlags.
        /// </summary>
        public ReferenceInfoFlags flags;

        /// <summary>
        /// Offset in the comma separated string containg the name of the Referenced Model
        /// </summary>
        public UInt32 refModelNameOffset;

        /// <summary>
        /// Offset in the comma separated string containg the name of the Referenced File Name
        /// </summary>
        public UInt32 refFileNameOffset;

        
    }

    /// <summary>
    /// Flags that define additional information about a reference.
    /// </summary>
    [Flags]
    public enum ReferenceInfoFlags
    {
        None = 0,
        DisplayRaster = ( 1 << 1 ),
        RefHasMoved = ( 1 << 2 ),         // For DGN's only
        OverlayAttachment = ( 1 << 3 ),       // For DGN's only
        ReferenceHasCopied = (1 << 4  ), // if the referenced model has copied this time
        RedlineRef = (1 << 5),
        UnderlayAttachment = ( 1 << 6 ),     // For DGN's only
        ViewportAttachment = ( 1 << 7 ),     // For DGN's only
    };


    /// <summary>
    /// Interface used to determine whether a document's file can be reused or if a new file
    /// location must be established.
    /// </summary>
    [Guid("FFCB000C-27EE-4AAB-B2FF-4CFCABF227DD"), InterfaceType( ComInterfaceType.InterfaceIsIUnknown )]
    public interface IFileFetchContext
    {
        void OnCheckForDocumentFileReuse
        (
            [In] ref Guid docGuid,
            [In] Int32 folderId,
            [In] Int32 documentId,
            [Out, MarshalAs( UnmanagedType.Bool )] out Boolean reuseExistingFile
        );

        void OnConfirmLocationForDocumentFile
        (
            [In] ref Guid docGuid,
            [In] Int32 folderId,
            [In] Int32 documentId, 

            [In, Out, MarshalAs( UnmanagedType.BStr )] ref String directory,
            [In, Out, MarshalAs( UnmanagedType.BStr )] ref String fileName
        );
    }

    /// <summary>
    /// Interface used to cache instances by doc guid and document version link time.
    /// </summary>
    [Guid("A7779E93-B55A-4276-915A-3B7523B4AD2C"), InterfaceType( ComInterfaceType.InterfaceIsIUnknown )]
    public interface IOperationScopedCache
    {
        void CacheInstance
        (
            [In] ref Guid uniqueId,
            [In, MarshalAs( UnmanagedType.IUnknown )] Object instance
        );

        void GetCachedInstance
        (
            [In] ref Guid uniqueId,
            [Out, MarshalAs( UnmanagedType.IUnknown )] out Object instance
        );
    }
}


namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    using System;

    public enum AttributeFileAssociation
    {
        None,
        FileName,
        FileSize,
        UploadTime
    }

    public enum ChangedDocumentState
    {
        Unknown = 0,
        NoChanges = 1,
        NewVersion = 18, //0x0000012
        Modified = 20, //0x00000014
        DocumentMissing = 64, //0x00000040
        Suppressed = 128, //0x00000080
    }

    /// <summary>
    /// These states describe operations supported by Packages
    /// </summary>
    public enum DraftIssuingStates
    {
        /// <summary>
        /// This is the initial state when no operations has been performed yet.
        /// </summary>
        None = 0,

        /// <summary>
        /// This is the state when packing or issuing fails.
        /// </summary>
        PackingIssuingFailed = -1,

        /// <summary>
        /// This state means that issuing or packing process is still running and not yet completed.
        /// </summary>
        PackingIssuingInProgress = 1,

        /// <summary>
        /// This state means that issuing or packing process has successfully completed.
        /// </summary>
        PackingIssuingComplete = 2,

        /// <summary>
        /// This state means that package has started the sending for review routine.
        /// </summary>
        SentForReview = 3,

        /// <summary>
        /// This state means that package was rejected by the reviewer.
        /// </summary>
        RejectedByReviewer = 4,

        /// <summary>
        /// This state means that package was received for review.
        /// </summary>
        ReceivedForReview = 5,
    }

    /// <summary>
    /// Template type
    /// </summary>
    public enum DraftTemplateType
    {
        NoTemplate = 0,
        CopyIncoming = 2,
        CopyOutgoing = 3,
    }

    public interface IGuidObject
    {
        Guid Id { get; }
    }

    public interface IUrlProvider
    {
        string PortalUri { get; }
        string SupplyChainPortalUrl { get; }
    }

    /// <summary>
    /// Types of transmittals, can act also as bit mask filters
    /// </summary>
    [Flags]
    public enum ListFilterTypes
    {
        None = 0,
        Transmittal = 1,
        RFI = 2,
        Correspondence = 4,
        All = Transmittal | RFI | Correspondence,
    }

    public enum NotificationType
    {
        NewTransmittal = 0,
        ExternalUserCreated = 1,
        FullResponseReceived = 2,
        TransmittalRecall = 3,
        IntIssueDateReminder = 4,
        ExtAckDateReminder = 5,
        ExtRespOverdue = 6,
        IntRespOverdue = 7,
        ExtAckOverdue = 8,
        IntAckOverdue = 9,
        SentForInternalReview = 10, //0x0000000A
        SentForInternalReviewIssued = 11, //0x0000000B
        SomeResponsesReceived = 12, //0x0000000C
        ExtPasswordRecovery = 13, //0x0000000D
        ExtRespDateReminder = 14, //0x0000000E
        IntIssueDateOverdue = 15, //0x0000000F
        IntReviewRejected = 16, //0x00000010
        TrIssueFailed = 17, //0x00000011
    }

    public enum PackageDirection
    {
        Draft = 0,
        Incoming = 1,
        Outgoing = 2
    }

    /// <summary>
    /// Transmittal and RFI acknowledgement status.
    /// Stored in the BTS_P_RESPONSE document attribute
    /// </summary>
    public enum PWAckStatus
    {
        /// <summary>
        /// Default and initial value
        /// </summary>
        None = 0,
        Acknowledged = 1,
        Rejected = 2
    }

    /// <summary>
    /// Advisory mode answer status.
    /// </summary>
    public enum PWAdvisoryAnswerStatus
    {
        Pending = 0,
        Answered = 1,
        NotRequired = 2
    }

    public enum PWAttachmentState
    {
        Existing,
        Added,
        Removed
    }

    /// <summary>
    /// Roles for RFI attributes
    /// </summary>
    public enum PWRFIAttributeRole
    {
        // unsupported in the create item, internal only
        Default = 0,
        Priority = 1, //RFI only
        ImpactAssessmentHeader = 10, // internal only, will be auto created
        ImpactAssessmentRow = 11, // internal only, will be auto created
        EBDocument = 101,
        EBLocation = 102,
        EBProject = 103,
        EBTag = 104,
    }

    /// <summary>
    /// Sequence numbers of the standard RFI properties among the template properties
    /// </summary>
    public enum PWOutgoingRFIStandardProperties
    {
        Classification = -40,
        Priority = -32,
        FoundBy = -24,
        FoundDate = -16,
    }

    /// <summary>
    /// Response types
    /// </summary>
    public enum PWResponseType
    {
        Approved = 1,
        ApprovedWithComments = 2, //0x00000002
        RejectedToReviseAndResubmit = 3, //0x00000003
        Rejected = 4, //0x00000004
        DeclinedToRespond = 5, //0x00000005
        None = 6, //0x00000006
        Commented = 7, //0x00000007
        NotRequired = 8, //0x00000008
    }

    public enum PWTrDocType
    {
        Regular,
        Reference,
        Ignored,
    }

    /// <summary>
    /// These data types are supported by IPWViewRow
    ///
    /// The GetColumnValue method can be used to get String or Int (IdArray) values.
    /// </summary>
    public enum PWViewColumnDataType
    {
        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_BOOLEAN of System.Boolean
        /// </summary>
        Boolean = 1,

        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_DATETIME of System.DateTime
        /// </summary>
        DateTime = 2,

        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_DECIMAL of System.Decimal
        /// </summary>
        Decimal = 3,

        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_INTEGER of System.Int32
        /// </summary>
        Integer = 4,

        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_INTEGER_SIZE_IN_BYTES of System.UInt32
        /// </summary>
        IntegerSizeInBytes = 5,

        /// <summary>
        /// This data type is supported natively and corresponds to BTS_ATTRIBUTE_OPT_DATA_TYPE.BTS_OPT_DATA_TYPE_STRING of System.String
        /// </summary>
        String = 6,

        /// <summary>
        /// This data type is supported in an ad hoc fashion and corresponds to Azure.EnterpriseBasic.APIClasses.EBData[]
        ///
        /// Ad hoc types are allowed only in the second and subsequent columns for a given view. GetColumnValue automatically unpacks collections of this type.
        /// </summary>
        IdArray = 14, //0x0000000E
    }

    public enum ProjectLinkStatus
    {
        Pending = 0,
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Deleted = 4,
        AcceptedJoined = 5,
    }

    /// <summary>
    /// Types of Transmittals share the same object class. But have different folders. 
    /// This enum is used for special logic per each type of these folders.
    /// </summary>
    public enum ProjectTransmittalListType
    {
        Drafts = 1,
        Issued = 2,
        Submittals = 3
    }

    public enum RFIResponseStates
    {
        NotSent,
        PreliminaryResponseSent,
        ResponseSent,
        ResponseRejected,
        ResponseAccepted,
    }

    /// <summary>
    /// This document does not have correspondence and RFIs
    /// But the external portal distinguishes this too
    /// Also note, that Submittal is attribute SU and our 
    /// allowed values for us have nothing to do with 
    /// attribute DocumentStatus, which is also different.
    ///
    /// Pending is not in effect for transmittals
    /// </summary>
    public enum RFIStatuses
    {
        /// <summary>
        /// This comes from the old "Pending" value, however
        /// it was never in use in the folder list...
        /// </summary>
        Draft = 0,
        IssueInProgress = 1,
        Issued = 2, //0x00000002
        Recalled = 3, //0x00000003
        Rejected = 4,
        Submittal = 5
    }

    /// <summary>
    /// UI Element types that can list Recipient objects
    /// </summary>
    public enum RecipientType
    {
        // BTS_P_RECIPIENT_INTERNAL      { doc = doc_BsiTransmittalInternalRecipient; part = BTS_RECIP_PART_ATTR; dir = 0; }
        Internal = 1, //0x00000001,
        // BTS_P_RECIPIENT_EXTERNAL      { doc = doc_BsiTransmittalExternalRecipient; part = BTS_RECIP_PART_ATTR; dir = 1; }
        External = 2
    }

    public enum ReminderType
    {
        IssueDateReminder = 1, //0x00000001,
        AcknowledgeDateReminder = 2, //0x00000002,
        ResponseDateReminder = 3, //0x00000003,
        IssueOverDueReminder = 4, //0x00000004,
        AcknowledgeOverDueReminder = 5, //0x00000005,
        ResponseOverDueReminder = 6, //0x00000006
    }

    public enum SnapshotStatus
    {
        None = 0,
        Outdated = 1,
        Current = 2,
        Newer = 3,
        Corrupt = 4,
        Missing = 5
    }

    public enum TransmittalStatuses
    {
        Draft = 0,
        DispatchInProgress = 1,
        DispatchCompleted = 2, //0x00000002
        Recalled = 3, //0x00000003
        Submittal = 4,
        Archived = 5,
        Rejected = 6
    }
}
