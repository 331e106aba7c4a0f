/*
 * Declares three audit enums: operation kinds, and two entity-kind enums whose like-named members
 * carry identical numbers. Every operation value is written out, so reordering its lines changes
 * no number.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum AuditOperationType
    {
        /// <summary>
        /// Unknown takes zero, the default of an unassigned field, and the values then run without
        /// gaps from 1 to 64 before the explicit extras below.
        /// </summary>
        Unknown = 0,

        SaveDraft = 1,

        SaveRfiDraft = 2,

        DeleteDraft = 3,

        SendForReview = 4,

        RejectReview = 5,

        SubmitCoverLetter = 6,

        SubmitCompressedContent = 7,

        ChangeIssueStatus = 8,

        StartIssue = 9,

        CancellingIssue = 10,

        CanceledIssue = 11,

        CancelIssueFailed = 12,

        DraftToIssuedPackage = 13,

        SendPackage = 14,

        ReceivePackageAcknowledge = 15,

        ReceiveIncomingPackage = 16,

        CreateDraft = 17,

        CreateRfiDraft = 18,

        RejectPackage = 19,

        RecallPackage = 20,

        AddAdditionalReviewers = 21,

        RemoveAdditionalReviewers = 22,

        AddAnswerAdvisors = 23,

        RemoveAnswerAdvisors = 24,

        ForwardRfi = 25,

        AnswerRfiQuestion = 26,

        AdvisoryAnswer = 27,

        AcceptRfiAnswer = 28,

        RejectRfiAnswer = 29,

        SavedRfiAnswer = 30,

        Respond = 31,

        AdditionalReviewerRespond = 32,

        FinalResponse = 33,

        SaveResponse = 34,

        Archive = 35,

        Unarchive = 36,

        UnlockResponse = 37,

        DownloadResponse = 38,

        DownloadContents = 39,

        DownloadRFIQuestionFile = 40,

        DownloadRFIAnswerFile = 41,

        ImportContents = 42,

        ImportResponses = 43,

        ReceivePackageAcknowledgeSent = 44,

        ReceivePackageAcknowledgeFailed = 45,

        InviteAcceptedByRecipient = 46,

        InviteRejectedByRecipient = 47,

        InviteDeletedBySender = 48,

        NewInviteSentToRecipient = 49,

        ForwardPackage = 50,

        DelegateRespond = 51,

        DelegateAnswer = 52,

        RecipientDelegated = 53,

        RejectRfiAnswerReview = 54,

        AcceptRfiAnswerReview = 55,

        RequestRfiAnswerReview = 56,

        CancelRfiAnswerReview = 57,

        CreateCorrDraft = 58,

        SaveCorrDraft = 59,

        SendCorrResponse = 60,

        ReceiveCorrResponse = 61,

        SendLinkViaEmail = 62,

        DownloadCorrQuestionFile = 63,

        DownloadCorrAnswerFile = 64,

        // Members callers name that no first-commit member is, each with a value of its own
        Invite_Sent = 65,
        /// <summary>
        /// Values 66 to 70 and 72 to 75 are unassigned, so casting them yields unnamed values that
        /// print as plain numbers.
        /// </summary>
        DelegateBatchResponded = 71,
        RecipientAcknowledgedPackageBatch = 76,
    }

    /// <summary>
    /// Implicit members continue from their anchors: Outgoing is 2, Incoming 3, RfiOutgoing 12 and
    /// RfiIncoming 13.
    /// </summary>
    public enum AuditPackageType
    {
        Draft = 1,
        Outgoing,
        Incoming,
        RfiDraft = 11,
        RfiOutgoing,
        RfiIncoming
    }

    /// <summary>
    /// Like-named members share AuditPackageType's numbers, so a cast between the two keeps the
    /// name; for example, 12 is RfiOutgoing in both. CorrOutgoing and CorrIncoming are 32 and 33.
    /// </summary>
    public enum AuditedEntityType
    {
        Draft = 1,
        Outgoing,
        Incoming,
        RfiDraft = 11,
        RfiOutgoing,
        RfiIncoming,
        Project = 20,
        CorrDraft = 31,
        CorrOutgoing,
        CorrIncoming
    }
}
