/*
 * Error codes start at 1000 and rise by one per member, so InaccessibleExternalFile is 1023.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum IssueErrorType
    {
        UnexpectedError = 1000,

        Timeout,

        InvalidRecipients,

        PurposeNotSet,

        NoRecipientsSet,

        NoRFIQuestionSet,

        MoreThanOneQuestion,

        QuestionsWithoutText,

        InvalidReqFlags,

        NoRecipsRespRequired,

        MoreThanOneRecipRespReq,

        ErrorOnSending,

        DxMDocumentsAreNotValid,

        SchedulingDateNotValid,

        NewVersionRecipsOnInvites,

        HasEmptyRequiredAttribute,

        ClassificationNotSet,

        ClassificationNotValid,

        InvalidDxMRecipients,

        MismatchedDxMRecipients,

        DxMRecipientAsAdvisor,

        DxMPendingConsolidatorInvite,

        DxMPendingAdvisorInvite,

        /// <summary>
        /// Appending members after this one keeps every earlier code unchanged, while inserting
        /// earlier shifts all the codes that follow.
        /// </summary>
        InaccessibleExternalFile
    }
}
