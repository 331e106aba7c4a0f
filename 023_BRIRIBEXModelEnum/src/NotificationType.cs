namespace BRIRIBEX.Model.Enum
{
    public enum NotificationType : int
    {
        /// <summary>
        /// Template notification that will be copied and used for notifying users
        /// </summary>
        NotificationTemplate = 0,
        /// <summary>
        /// Transmittal issue date is reached. Issuing was failed
        /// </summary>
        TrIssueFailed = 1,
        /// <summary>
        /// RFI issue date is reached. Issuing was failed
        /// </summary>
        RFIIssueFailed = 101,
        /// <summary>
        /// CORR issue date is reached. Issuing was failed
        /// </summary>
        CorrIssueFailed = 201,
        /// <summary>
        /// Transmittal was recalled by author
        /// </summary>
        TransmittalRecall = 2,
        /// <summary>
        /// RFI was recalled by author
        /// </summary>
        RFIRecall = 102,
        /// <summary>
        /// CORR was recalled by author
        /// </summary>
        CorrRecall = 202,
        /// <summary>
        /// Transmittal answers were rejected
        /// </summary>
        TransmittalReject = 3,
        /// <summary>
        /// RFI answers were rejected
        /// </summary>
        RFIReject = 103,
        /// <summary>
        /// CORR answers were rejected
        /// </summary>
        CorrReject = 203,
        /// <summary>
        /// Transmittal was rejected by external participants
        /// </summary>
        TransmittalRejectForAuthor = 38,
        /// <summary>
        /// RFI was rejected by external participants
        /// </summary>
        RFIRejectForAuthor = 138,
        /// <summary>
        /// CORR was rejected by external participants
        /// </summary>
        CorrRejectForAuthor = 238,
        /// <summary>
        /// Internal transmittal was recalled by author
        /// </summary>
        IntTransmittalRecall = 4,
        /// <summary>
        /// Internal RFI was recalled by author
        /// </summary>
        IntRFIRecall = 104,
        /// <summary>
        /// Internal Corr was recalled by author
        /// </summary>
        IntCorrRecall = 204,
        /// <summary>
        /// Internal transmittal was recalled by author
        /// </summary>
        IntTransmittalRecallForCreator = 37,
        /// <summary>
        /// Internal RFI was recalled by author
        /// </summary>
        IntRFIRecallForCreator = 137,
        /// <summary>
        /// Internal Corr was recalled by author
        /// </summary>
        IntCorrRecallForCreator = 237,
        InvalidDxM = 41,
        ExternalIviteReject = 51,
        SubmittalReject = 44,
        IncRFIReject = 144,
        IncCorrReject = 244,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        FullResponseRecieved = 5,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        RFINormAnswerRecieved = 105,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        CorrFullResponseReceived = 205,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        FullResponseRecievedForCreator = 35,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        RFINormAnswerRecievedForCreator = 135,
        /// <summary>
        /// Full response was received from recipient(s)
        /// </summary>
        CorrFullResponseReceivedForCreator = 235,
        /// <summary>
        /// Response date for external type(s) of recipients is overdue
        /// </summary>
        ExtRespOverdue = 6,
        /// <summary>
        /// Response date for external type(s) of recipients is overdue
        /// </summary>
        RFIExtRespOverdue = 106,
        /// <summary>
        /// Response date for external type(s) of recipients is overdue
        /// </summary>
        CorrExtRespOverdue = 206,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue
        /// </summary>
        IntRespOverdue = 7,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue. Notification for creator
        /// </summary>
        IntRespOverdueForCreator = 40,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue
        /// </summary>
        RFIIntRespOverdue = 107,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue. Notification for creator
        /// </summary>
        RFIIntRespOverdueForCreator = 140,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue
        /// </summary>
        CorrIntRespOverdue = 207,
        /// <summary>
        /// Response date for internal type(s) of recipients is overdue. Notification for creator
        /// </summary>
        CorrIntRespOverdueForCreator = 240,
        /// <summary>
        /// At least one response were received from recipient(s)
        /// </summary>
        SomeResponsesRecieved = 8,
        /// <summary>
        /// At least one response were received from recipient(s), external type only
        /// </summary>
        SomeResponsesReceivedFromExternal = 52,
        /// <summary>
        /// At least one response were received from recipient(s). Notification for one recipient when he was able to proceed with work
        /// </summary>
        RFIPreAnswerRecieved = 108,
        /// <summary>
        /// At least one response were received from recipient(s)
        /// </summary>
        CorrSomeResponsesReceived = 208,
        /// <summary>
        /// At least one response were received from recipient(s). Notification for creator
        /// </summary>
        SomeResponsesRecievedForCreator = 36,
        /// <summary>
        /// At least one response were received from recipient(s). Notification for creator of one recipient when he was able to proceed with work
        /// </summary>
        RFIPreAnswerRecievedForCreator = 136,
        /// <summary>
        /// At least one response were received from recipient(s). Notification for creator
        /// </summary>
        CorrSomeResponsesReceivedForCreator = 236,
        /// <summary>
        /// Response date reminder for external type(s) of recipients
        /// </summary>
        ExtRespDateReminder = 9,
        /// <summary>
        /// Response date reminder for external type(s) of recipients
        /// </summary>
        RFIExtRespDateReminder = 109,
        /// <summary>
        /// Response date reminder for external type(s) of recipients
        /// </summary>
        CorrExtRespDateReminder = 209,
        CorrOptionalResponseReceived = 232,
        CorrOptionalResponseReceivedForCreator = 233,
        /// <summary>
        /// Acknowledge date reminder for external and internal type(s) of recipients
        /// </summary>
        ExtAckDateReminder = 10,
        /// <summary>
        /// Acknowledge date reminder for external and internal type(s) of recipients
        /// </summary>
        RFIExtAckDateReminder = 110,
        /// <summary>
        /// Acknowledge date reminder for external and internal type(s) of recipients
        /// </summary>
        CorrExtAckDateReminder = 210,
        /// <summary>
        /// Acknowledge date is overdue for external type(s) of recipients
        /// </summary>
        ExtAckOverdue = 11,
        /// <summary>
        /// Acknowledge date is overdue for external type(s) of recipients
        /// </summary>
        RFIExtAckOverdue = 111,
        /// <summary>
        /// Acknowledge date is overdue for external type(s) of recipients
        /// </summary>
        CorrExtAckOverdue = 211,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients
        /// </summary>
        IntAckOverdue = 12,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients. Notification for creator
        /// </summary>
        IntAckOverdueForCreator = 39,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients
        /// </summary>
        RFIIntAckOverdue = 112,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients. Notification for creator
        /// </summary>
        RFIIntAckOverdueForCreator = 139,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients
        /// </summary>
        CorrIntAckOverdue = 212,
        /// <summary>
        /// Acknowledge date is overdue for internal type(s) of recipients. Notification for creator
        /// </summary>
        CorrIntAckOverdueForCreator = 239,
        /// <summary>
        /// New transmittal was sent to external participants
        /// </summary>
        NewTransmittal = 13,
        /// <summary>
        /// New transmittal was sent to external participants
        /// </summary>
        NewTransmittalWithAdvisors = 43,
        /// <summary>
        /// New RFI was sent to participants
        /// </summary>
        NewRFI = 113,
        /// <summary>
        /// New CORR was sent to participants
        /// </summary>
        NewCorr = 213,
        /// <summary>
        /// Issue date reminder for internal type(s) of recipients
        /// </summary>
        IntIssueDateReminder = 14,
        /// <summary>
        /// Moved to Sent for Item issued for internal type(s) of recipients
        /// </summary>
        SentForInternalReviewIssued = 15,
        /// <summary>
        /// Moved to Sent for Item issued for internal type(s) of recipients
        /// </summary>
        RFISentForInternalReviewIssued = 115,
        /// <summary>
        /// Moved to Sent for Item issued for internal type(s) of recipients
        /// </summary>
        CorrSentForInternalReviewIssued = 215,
        /// <summary>
        /// Issue date overdue
        /// </summary>
        IntIssueDateOverdue = 16,
        NewUpcoming = 34,
        NewRFIUpcoming = 134,
        NewCorrUpcoming = 234,
        /// <summary>
        /// Notification for creator when user moved transmittal into any def status
        /// </summary>
        SentForInternalReview = 17,
        /// <summary>
        /// Notification for creator when user moved transmittal into any def status
        /// </summary>
        RFISentForInternalReview = 117,
        /// <summary>
        /// Notification for creator when user moved transmittal into any def status
        /// </summary>
        CorrSentForInternalReview = 217,
        /// <summary>
        /// Notification for creator when any of internal recipients want to send transmittal or RFI back
        /// </summary>
        IntReviewRejected = 18,
        /// <summary>
        /// Notification for creator when any of internal recipients want to send transmittal or RFI back
        /// </summary>
        RFIIntReviewRejected = 118,
        /// <summary>
        /// Notification for creator when any of internal recipients want to send transmittal or RFI back
        /// </summary>
        CorrIntReviewRejected = 218,


        // Approval Request
        RFIAnswerApprovalRequested = 160,
        RFIAnswerApprovalCancelled = 161,
        RFIAnswerApprovalRejected = 162,
        RFIAnswerApprovalAccepted = 163,
        RFIAnswerApprovalPending = 164,
        RFIAnswerApprovalOverdueReminder = 165,
        RFIAnswerApprovalOverdue = 166,

        RFIIntReactReminder = 119,
        RFIIntReactOverdue = 120,
        RFIExtReactOverdue = 121,
        RFIAcceptReactionNorm = 122,
        RFIRejectReactionNorm = 123,
        RFIAcceptReactionPre = 124,
        RFIRejectReactionPre = 125,
        /// <summary>
        /// Notification for new additional review request
        /// </summary>
        NewAdditionalReviewRequest = 26,
        /// <summary>
        /// Notification for new additional review request
        /// </summary>
        NewRFIAdditionalReviewRequest = 126,
        /// <summary>
        /// Notification for new additional review request for consolidator
        /// </summary>
        NewAdditionalReviewConsolidatorRequest = 42,
        /// <summary>
        /// Notification for new additional review request for consolidator
        /// </summary>
        NewRFIAdditionalReviewConsolidatorRequest = 142,
        /// <summary>
        /// Reminder about additional review request
        /// </summary>
        AdditionalReviewReminder = 27,
        /// <summary>
        /// Additional review request is overdue
        /// </summary>
        AdditionalReviewOverdue = 28,
        /// <summary>
        /// Reminder about AR request for RFI
        /// </summary>
        RFIAdditionalReviewReminder = 127,
        /// <summary>
        /// AR request for RFI is overdue
        /// </summary>
        RFIAdditionalReviewOverdue = 128,
        /// <summary>
        /// Notification for creator when at least one of participants was received response for additional review request
        /// </summary>
        AddRevSomeResponsesRecieved = 29,
        /// <summary>
        /// Notification for creator when all participants were received response for additional review request
        /// </summary>
        AddRevFullResponseRecieved = 30,
        /// <summary>
        /// Notification for creator when at least one of participants was received response for additional review request
        /// </summary>
        RFIAddRevSomeResponsesRecieved = 129,
        /// <summary>
        /// Notification for creator when all participants were received response for additional review request
        /// </summary>
        RFIAddRevFullResponseRecieved = 130,
        /// <summary>
        /// Notification for participant when additional review request was revoked
        /// </summary>
        AdditionalReviewRevoked = 31,
        /// <summary>
        /// Notification for participant when additional review RFI request was revoked
        /// </summary>
        RFIAdditionalReviewRevoked = 131,
        /// <summary>
        /// Notification for participant when additional review request was updated
        /// </summary>
        AdditionalReviewUpdated = 32,
        /// <summary>
        /// Notification for participant when user adds new internal or external participants to transmittal after it was issued
        /// </summary>
        NewParticipant = 33,


        /// <summary>
        /// Notification for all external recipients when internal share transmittal
        /// </summary>
        IncTransmittalShareViaEmail = 45,
        /// <summary>
        /// Notification for all creator and internal user when external user update transmittal share
        /// </summary>
        OutTransmittalShareViaEmail = 46,


        TestNotification = 900
    }
}
