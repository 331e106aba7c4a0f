namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Enumerations used to determine error IDs for specific errors.
    /// Number error ID is in format [UserLevel][ErrorType][Action]:
    ///    *[UserLevel] - 1 - user level errors, 2 - developer level errors
    ///    *[ErrorType] - 000 - Validation error, 001 - Error, 002 - Container specific errors
    ///    *[Action] - 00 - Get,    01 - Create,    02 - Update,    03 - Del,  Other like indexes up to 99 for one error type
    /// </summary>

    public enum StateValidationError : uint
    {
        #region ** StateValidationError

        /// <summary>
        /// One or more package recipients are not valid.
        /// </summary>
        InvalidRecipients = ErrorIdConstants.InvalidRecipients,

        /// <summary>
        /// Transmittal purpose not set.
        /// </summary>
        PurposeNotSet = ErrorIdConstants.PurposeNotSet,

        /// <summary>
        /// Package has no recipients
        /// </summary>
        NoRecipientsSet = ErrorIdConstants.NoRecipientsSet,

        /// <summary>
        /// RFI should contain at least one question.
        /// </summary>
        NoRFIQuestionSet = ErrorIdConstants.NoRFIQuestionSet,

        /// <summary>
        /// RFI containing more then one question.
        /// </summary>
        MoreThanOneQuestion = ErrorIdConstants.MoreThanOneQuestion,

        /// <summary>
        /// All questions have to have text.
        /// </summary>
        QuestionsWithoutText = ErrorIdConstants.QuestionsWithoutText,

        /// <summary>
        /// Invalid values of flags, 'IsResponseRequired' can not differ from 'IsAcknowledgeRequired'.
        /// </summary>
        InvalidPackageRespondingFlags = ErrorIdConstants.InvalidPackageRespondingFlags,

        /// <summary>
        /// At least one of recipients should ResponseRequired.
        /// </summary>
        NoRecipsRespRequired = ErrorIdConstants.NoRecipsRespRequired,

        /// <summary>
        /// No more then one recipient should ResponseRequired.
        /// </summary>
        MoreThanOneRecipRespReq = ErrorIdConstants.MoreThanOneRecipRespReq,

        /// <summary>
        /// Classification documents attribute validation error.
        /// </summary>
        DxMDocumentsAreNotValid = ErrorIdConstants.DxMDocumentsAreNotValid,

        /// <summary>
        /// Scheduling data is not valid.
        /// </summary>
        SchedulingDateNotValid = ErrorIdConstants.SchedulingDateNotValid,

        /// <summary>
        /// New version package can not contain recipients on invites.
        /// </summary>
        NewVersionRecipsOnInvites = ErrorIdConstants.NewVersionRecipsOnInvites,

        /// <summary>
        /// One or more required document attribute values were not filled
        /// </summary>
        HasEmptyRequiredAttribute = ErrorIdConstants.HasEmptyRequiredAttribute,


        /// <summary>
        /// Classification is required in order to issue the package.
        /// </summary>
        ClassificationNotSet = ErrorIdConstants.ClassificationNotSet,

        /// <summary>
        /// Selected classification is not a valid classification based on project settings.
        /// </summary>
        ClassificationNotValid = ErrorIdConstants.ClassificationNotValid,

        /// <summary>
        /// Project participant is not active.
        /// </summary>
        ProjectParticipantNotActive = ErrorIdConstants.ProjectParticipantNotActive,

        /// <summary>
        /// Review already accepted.
        /// </summary>
        ReviewAlreadyAccepted = ErrorIdConstants.ReviewAlreadyAccepted,

        /// <summary>
        /// Review already rejected.
        /// </summary>
        ReviewAlreadyRejected = ErrorIdConstants.ReviewAlreadyRejected,

        /// <summary>
        /// Missing response text.
        /// </summary>
        MissingResponseText = ErrorIdConstants.MissingResponseText,

        /// <summary>
        /// Package is not issued.
        /// </summary>
        PackageNotIssued = ErrorIdConstants.PackageNotIssued,

        /// <summary>
        /// Package is recalled.
        /// </summary>
        PackageIsRecalled = ErrorIdConstants.PackageIsRecalled,

        /// <summary>
        /// Package is rejected.
        /// </summary>
        PackageIsRejected = ErrorIdConstants.PackageIsRejected,

        /// <summary>
        /// The package was not acknowleged.
        /// </summary>
        PackageNotAcknowledged = ErrorIdConstants.PackageNotAcknowledged,

        /// <summary>
        /// The recipient is not required to acknowledge.
        /// </summary>
        AcknowledgmentNotRequired = ErrorIdConstants.AcknowledgmentNotRequired
        #endregion
    }

    public enum DelegateErrorType : uint
    {
        #region ** DelegateErrorType

        /// <summary>
        /// Package cannot be delegated. You are not a member of the same project.
        /// </summary>
        NotInSameProject = ErrorIdConstants.DelegateNotInSameProject,

        /// <summary>
        /// Only project administrators can delegate tasks that are not assigned to them. Recipients can only delegate their own tasks.
        /// </summary>
        NotAdmin = ErrorIdConstants.DelegateNotAdmin,

        /// <summary>
        /// Cannot delegate. No pending actions remain.
        /// </summary>
        NoAction = ErrorIdConstants.DelegateNoAction
        #endregion
    }

    public enum AdditionalReviewerErrorType : uint
    {
        #region ** AdditionalReviewerErrorType

        /// <summary>
        /// Review can not be made by this user.
        /// </summary>
        InvalidReviewers = ErrorIdConstants.InvalidAdditionalReviewers

        #endregion
    }

    public enum WorkerRoleInvalidInputErrorType : uint
    {
        #region ** WorkerRoleInvalidInputErrorType

        /// <summary>
        /// Issue pacakge contains invalid .zip file.
        /// </summary>
        InvalidZip = ErrorIdConstants.WorkerRoleInvalidZip,

        /// <summary>
        /// Issue pacakge contains zip file with more than one potential attribute templates
        /// </summary>
        MultipleAttributeTemplates = ErrorIdConstants.WorkerRoleMultipleAttributeTemplates
        #endregion
    }

    public enum AlreadyStartedErrorType : uint
    {
        #region ** AlreadyStartedErrorType

        /// <summary>
        /// Package recall already has been started.
        /// </summary>
        PackageRecall = ErrorIdConstants.AlreadyStartedPackageRecall,

        /// <summary>
        /// Package cancel already has been started.
        /// </summary>
        PackageCancel = ErrorIdConstants.AlreadyStartedPackageCancel,

        /// <summary>
        /// Issue task already has been started.
        /// </summary>
        IssueTask = ErrorIdConstants.AlreadyStartedIssueTask
        #endregion
    }

    public enum AlreadyLockedErrorType : uint
    {
        #region ** AlreadyLockedErrorType

        /// <summary>
        /// Entity already locked.
        /// </summary>
        EntityAlreadyLocked = ErrorIdConstants.AlreadyLockedEntity
        #endregion
    }
    public enum AlreadyCompletedErrorType : uint
    {
        #region ** AlreadyCompletedError

        /// <summary>
        /// Enable project is already completed.
        /// </summary>
        EnableProject = ErrorIdConstants.AlreadyCompletedEnableProject,

        /// <summary>
        /// Disable project is already completed.
        /// </summary>
        DisableProject = ErrorIdConstants.AlreadyCompletedDisableProject,

        /// <summary>
        /// Issue is already completed.
        /// </summary>
        Issue = ErrorIdConstants.AlreadyCompletedIssue,

        /// <summary>
        /// Package recall is already completed.
        /// </summary>
        PackageRecall = ErrorIdConstants.AlreadyCompletedPackageRecall,

        /// <summary>
        /// Acknowledge outgoing is already completed.
        /// </summary>
        AcknowledgeOutgoing = ErrorIdConstants.AlreadyCompletedAcknowledgeOutgoing,

        /// <summary>
        /// Acknowledge incoming is already completed.
        /// </summary>
        AcknowledgeIncoming = ErrorIdConstants.AlreadyCompletedAcknowledgeIncoming,

        /// <summary>
        /// Register project is already completed.
        /// </summary>
        RegisterProject = ErrorIdConstants.AlreadyCompletedRegisterProject,

        /// <summary>
        /// Request answer review is already completed.
        /// </summary>
        RequestAnswerReview = ErrorIdConstants.AlreadyCompletedRequestAnswerReview,

        /// <summary>
        /// Package respond is already completed.
        /// </summary>
        PackageRespond = ErrorIdConstants.AlreadyCompletedPackageRespond,

        /// <summary>
        /// Package reject is already completed.
        /// </summary>
        PackageReject = ErrorIdConstants.AlreadyCompletedPackageReject,

        /// <summary>
        /// PackageReceived is already completed.
        /// </summary>
        PackageReceived = ErrorIdConstants.AlreadyCompletedPackageReceived
        #endregion
    }

    public enum DataChangedErrorType : uint
    {
        #region DataChangedErrorType
        /// <summary>
        /// Blob data has changed.
        /// </summary>
        Blob = ErrorIdConstants.BlobChanged,

        /// <summary>
        /// Recipient data has changed.
        /// </summary>
        Recipient = ErrorIdConstants.RecipientChanged
        #endregion
    }
}
