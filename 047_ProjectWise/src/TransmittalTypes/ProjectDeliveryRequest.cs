using System;

namespace TransmittalTypes {
    public interface IGuidObject {
        Guid ItemId { get; }
    }
    public interface IUriObject {
        string Uri { get; }
    }
    public enum TransmittalStatuses {
        /// <summary>
        /// A Transmittal or RFI that is being prepared but not sent.
        /// </summary>
        Draft = 0,
        /// <summary>
        /// A dispatched transmittal that is realizing its design content and sending it to the recipients
        /// </summary>
        DispatchInProgress = 1,
        /// <summary>
        /// A Transmittal or RFI that has been issued to its recipients.
        /// </summary>
        DispatchCompleted = 2,
        /// <summary>
        /// A Transmittal or RFI that has been un-issued of some sort.
        /// </summary>
        Recalled = 3,
        Submittal = 4,
        /// <summary>
        /// An archived state.
        /// </summary>
        Archived = 5,
        Rejected = 6,
    }
    public enum RFIStatuses {
        /// <summary>
        /// A Transmittal or RFI that is being prepared but not sent.
        /// </summary>
        Draft = 0,
        /// <summary>
        /// Transition state that says that sending has begun, but not completed
        /// </summary>
        IssueInProgress = 1,
        /// <summary>
        /// A Transmittal or RFI that has been issued to its recipients.
        /// </summary>
        Issued = 2,
        /// <summary>
        /// A Transmittal or RFI that has been un-issued of some sort.
        /// </summary>
        Recalled = 3,
        Rejected = 4,
        Submittal = 5,
    }
    public enum ProjectTransmittalListType {
        Drafts = 0x01,
        Issued = 0x02,
        Submittals = 0x04,
        DraftsAndIssued = 0x03,
    }
    public enum ListFilterType {
        None = 0,
        Transmittal = 1,
        RFI = 2,
    }
    public enum PWTrDocType {
        Regular = 0,
        Reference = 1,
        Ignored = 2,
    }
    public enum DraftIssuingStates {
        None = 0,
        /// <summary>
        /// Indicates that issuing has failed
        /// </summary>
        PackingIssuingFailed = -1,
        /// <summary>
        /// Indicates that issuing is currently being performed
        /// </summary>
        PackingIssuingInProgress = 1,
        /// <summary>
        /// Indicates that issuing is fully done
        /// </summary>
        PackingIssuingComplete = 2,

        SentForReview = 3,

        RejectedByReviewer = 4,

        ReceivedForReview = 5
    }

    public enum PWResponseType
    {
        Approved = 0x01,
        ApprovedWithComments = 0x02,
        RejectedToReviseAndResubmit = 0x03,
        Rejected = 0x04,
        DeclinedToRespond = 0x05,
        None = 0x06,
        Commented = 0x07
    }
    public enum PWAckStatus
    {
        None = 0x00,
        Acknowledged = 0x01,
        Rejected = 0x02
    }
    public enum PWResponseAttachmentsStatuses
    {
        InProc,
        Ok,
        Error,
        NoAttachments,
        MissingFiles
    }

    public enum PWViewColumnDataType
    {
        Boolean = 0x01,
        DateTime = 0x02,
        Decimal = 0x03,
        Integer = 0x04,
        IntegerSizeInBytes = 0x05,
        String = 0x06
    }

    public enum RecipientType {
        Internal = 1,
        External = 2
    }
    public enum ProjectLinkStatus {
        Pending = 0,
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Deleted = 4,
        AcceptedJoined = 5
    }
    public enum NotificationType
    {
        NewTransmittal = 0,
        ExternalUserCreated = 1,
        FullResponseRecieved = 2,
        TransmittalRecall = 3,
        IntIssueDateReminder = 4,
        ExtAckDateReminder = 5,
        ExtRespOverdue = 6,
        IntRespOverdue = 7,
        ExtAckOverdue = 8,
        IntAckOverdue = 9,
        SentForInternalReview = 10,
        SentForInternalReviewIssued = 11,
        SomeResponsesRecieved = 12,
        ExtPasswordRecovery = 13,
        ExtRespDateReminder = 14,
        IntIssueDateOverdue = 15,
        IntReviewRejected = 16,
        TrIssueFailed = 17
    }
    public enum RFIResponseStates {
        NotSent = 0,
        PreliminaryResponseSent = 1,
        ResponseSent = 2,
        ResponseRejected = 3,
        ResponseAccepted = 4
    }
    public enum ReminderType {
        IssueDateReminder = 1,
        AcknowledgeDateReminder = 2,
        ResponseDateReminder = 3,
        IssueOverDueReminder = 4,
        AcknowledgeOverDueReminder = 5,
        ResponseOverDueReminder = 6,
    }

    public enum PWAttachmentState {
        Existing = 0,
        Added = 1,
        Removed = 2
    }

    public enum SnapshotStatus {
        None = 0,

        Outdated = 1,

        Current = 2,

        Newer = 3,

        Corrupt = 4
    }

    public enum AttributeFileAsociation {
        None = 0,
        FileName = 1,
        FileSize = 2,
        UploadTime = 3
    }
}
