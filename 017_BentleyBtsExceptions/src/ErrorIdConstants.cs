namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Enumerations used to determine error IDs for specific errors.
    /// Number error ID is in format [UserLevel][ErrorType][Action]:
    ///    *[UserLevel]   - 1 - user level errors, 2 - developer level errors
    ///    *[ErrorType]   - 000 - Validation error, 001 - Error, 002 - Container specific errors
    ///    *[Action]      - 00 - Get,    01 - Create,    02 - Update,    03 - Del,  Other like indexes up to 99 for one error type
    /// </summary>
    public static class ErrorIdConstants
    {
        #region ** ErrorIdConstants

        /// <summary>
        /// All internal server errors starts with this number.
        /// </summary>
        public const uint UnhandledExceptionType = 0000000000;

        #region UserIssues 10XX XXX XXX

        /// <summary>
        /// User exception start.
        /// </summary>
        public const uint UserExceptionBase = 1000000000;

        #region Forbidden Exception (code: 1001)

        /// <summary>
        /// Forbidden exception start.
        /// </summary>
        public const uint ForbiddenExceptionBase = 1001000000;

        #region StateValidationException Exception (code: 10010000)

        /// <summary>
        /// StateValidationException exception start.
        /// </summary>
        public const uint StateValidationExceptionBase = 1001001000;

        /// <summary>
        /// One or more package recipients are not valid.
        /// </summary>
        public const uint InvalidRecipients = 1001001001;

        /// <summary>
        /// Transmittal purpose not set.
        /// </summary>
        public const uint PurposeNotSet = 1001001002;

        /// <summary>
        /// Package has no recipients
        /// </summary>
        public const uint NoRecipientsSet = 1001001003;

        /// <summary>
        /// RFI should contain at least one question.
        /// </summary>
        public const uint NoRFIQuestionSet = 1001001004;

        /// <summary>
        /// RFI containing more then one question.
        /// </summary>
        public const uint MoreThanOneQuestion = 1001001005;

        /// <summary>
        /// All questions have to have text.
        /// </summary>
        public const uint QuestionsWithoutText = 1001001006;

        /// <summary>
        /// Invalid values of flags, 'IsResponseRequired' can not differ from 'IsAcknowledgeRequired'.
        /// </summary>
        public const uint InvalidPackageRespondingFlags = 1001001007;

        /// <summary>
        /// At least one of recipients should ResponseRequired.
        /// </summary>
        public const uint NoRecipsRespRequired = 1001001008;

        /// <summary>
        /// No more then one recipient should ResponseRequired.
        /// </summary>
        public const uint MoreThanOneRecipRespReq = 1001001009;

        /// <summary>
        /// Classification documents attribute validation error.
        /// </summary>
        public const uint DxMDocumentsAreNotValid = 1001001010;

        /// <summary>
        /// Scheduling data is not valid.
        /// </summary>
        public const uint SchedulingDateNotValid = 1001001011;

        /// <summary>
        /// New version package can not contain recipients on invites.
        /// </summary>
        public const uint NewVersionRecipsOnInvites = 1001001012;

        /// <summary>
        /// One or more required document attribute values were not filled
        /// </summary>
        public const uint HasEmptyRequiredAttribute = 1001001013;

        /// <summary>
        /// Classification is required in order to issue the package.
        /// </summary>
        public const uint ClassificationNotSet = 1001001014;

        /// <summary>
        /// Selected classification is not a valid classification based on project settings.
        /// </summary>
        public const uint ClassificationNotValid = 1001001015;

        /// <summary>
        /// Project participant is not active.
        /// </summary>
        public const uint ProjectParticipantNotActive = 1001001016;

        /// <summary>
        /// Review already accepted.
        /// </summary>
        public const uint ReviewAlreadyAccepted = 1001001017;

        /// <summary>
        /// Review already rejected.
        /// </summary>
        public const uint ReviewAlreadyRejected = 1001001018;

        /// <summary>
        /// Missing response text.
        /// </summary>
        public const uint MissingResponseText = 1001001019;

        /// <summary>
        /// Package is not issued.
        /// </summary>
        public const uint PackageNotIssued = 1001001020;

        /// <summary>
        /// Package is recalled.
        /// </summary>
        public const uint PackageIsRecalled = 1001001021;

        /// <summary>
        /// Package is rejected.
        /// </summary>
        public const uint PackageIsRejected = 1001001022;

        /// <summary>
        /// The package was not acknowleged.
        /// </summary>
        public const uint PackageNotAcknowledged = 1001001023;

        /// <summary>
        /// The recipient is not required to acknowledge.
        /// </summary>
        public const uint AcknowledgmentNotRequired = 1001001024;

        /// <summary>
        /// StateValidationException exception end.
        /// </summary>
        public const uint StateValidationExceptionEnd = 1001001999;

        #endregion

        #region Delegate access exception (code: 10010020)
        /// <summary>
        /// Delegate access start.
        /// </summary>
        public const uint DelegateAccessExceptionBase = 1001002000;

        /// <summary>
        /// Package cannot be delegated. You are not a member of the same project.
        /// </summary>
        public const uint DelegateNotInSameProject = 1001002001;

        /// <summary>
        /// Only project administrators can delegate tasks that are not assigned to them. Recipients can only delegate their own tasks.
        /// </summary>
        public const uint DelegateNotAdmin = 1001002002;

        /// <summary>
        /// Cannot delegate. No pending actions remain.
        /// </summary>
        public const uint DelegateNoAction = 1001002003;

        /// <summary>
        /// Delegate access exception end.
        /// </summary>
        public const uint DelegateAccessExceptionEnd = 1001002999;

        #endregion

        /// <summary>
        /// Forbidden exception end.
        /// </summary>
        public const uint ForbiddenExceptionEnd = 1001999999;
        #endregion

        #region InvalidInput Exception (code: 1002)

        /// <summary>
        /// InvalidInputExceptionBase exception start.
        /// </summary>
        public const uint InvalidInputExceptionBase = 1002000000;

        #region RequiredRequestFieldMissingException Exception (code: 10020010)
        /// <summary>
        /// RequiredRequestFieldMissingExceptionBase exception start.
        /// </summary>
        public const uint RequiredRequestFieldMissingExceptionBase = 1002001000;

        /// <summary>
        /// RequiredRequestFieldMissingExceptionBase exception end.
        /// </summary>
        public const uint RequiredRequestFieldMissingExceptionEnd = 1002001999;

        #endregion

        #region WorkerRoleInvalidInputException (code: 10020020)
        /// <summary>
        /// WorkerRoleInvalidInputBase exception start.
        /// </summary>
        public const uint WorkerRoleInvalidInputBase = 1002002000;

        /// <summary>
        /// Issue pacakge contains invalid .zip archive.
        /// </summary>
        public const uint WorkerRoleInvalidZip = 1002002001;

        /// <summary>
        /// Issue pacakge contains zip file with more than one potential attribute templates
        /// </summary>
        public const uint WorkerRoleMultipleAttributeTemplates = 1002002002;

        /// <summary>
        /// WorkerRoleInvalidInputBase exception end.
        /// </summary>
        public const uint WorkerRoleInputInputEnd = 1002002999;

        #endregion

        #region AdditionalReviewer Exception (code: 10020030)
        /// <summary>
        /// AdditionalReviewer exception start.
        /// </summary>
        public const uint AdditionalReviewerExceptionBase = 1002003000;

        /// <summary>
        /// Package cannot be reviewed for given users.
        /// </summary>
        public const uint InvalidAdditionalReviewers = 1002003001;

        /// <summary>
        /// AdditionalReviewer exception end.
        /// </summary>
        public const uint AdditionalReviewerExceptionEnd = 1002003999;
        #endregion
        /// <summary>
        /// InvalidInputException exception end.
        /// </summary>
        public const uint InvalidInputExceptionEnd = 1002999999;
        #endregion

        #region InaccessableThroughApi Exception (code: 1003)

        /// <summary>
        /// InaccessableThroughApiExceptionBase exception start.
        /// </summary>
        public const uint InaccessableThroughApiExceptionBase = 1003000000;

        /// <summary>
        /// InaccessableThroughApiExceptionBase exception end.
        /// </summary>
        public const uint InaccessableThroughApiExceptionEnd = 1003999999;

        #endregion

        #region DbFilterNotSupportedException Exception (code: 1004)

        /// <summary>
        /// DbFilterNotSupportedException exception start.
        /// </summary>
        public const uint DbFilterNotSupportedExceptionBase = 1004000000;

        /// <summary>
        /// DbFilterNotSupportedException exception end.
        /// </summary>
        public const uint DbFilterNotSupportedExceptionEnd = 1004999999;

        #endregion

        #region Claim Exceptions (code: 1005)

        /// <summary>
        /// Claim exception start.
        /// </summary>
        public const uint ClaimExceptionBase = 1005000000;

        #region MissingClaim Exception (code: 10050010)

        /// <summary>
        /// MissingClaimException exception start.
        /// </summary>
        public const uint MissingClaimExceptionBase = 1005001000;

        /// <summary>
        /// MissingClaimException exception end.
        /// </summary>
        public const uint MissingClaimExceptionEnd = 1005001999;

        #endregion

        #region InvalidClaim Exception (code: 10050020)

        /// <summary>
        /// InvalidClaimException exception start.
        /// </summary>
        public const uint InvalidClaimExceptionBase = 1005002000;

        /// <summary>
        /// InvalidClaimException exception end.
        /// </summary>
        public const uint InvalidClaimExceptionEnd = 1005002999;

        #endregion

        /// <summary>
        /// Claim exception end.
        /// </summary>
        public const uint ClaimExceptionEnd = 1005999999;

        #endregion

        /// <summary>
        /// User exception end.
        /// </summary>
        public const uint UserExceptionEnd = 1999999999;
        #endregion

        #region EnviIssues 20XX XXX XXX

        /// <summary>
        /// All enviroment exception start with this number.
        /// </summary>
        public const uint EnvironmentalExceptionBase = 2000000000;

        #region ConflictException exception (code: 2001)

        /// <summary>
        /// ConflictExceptionBase exception start.
        /// </summary>
        public const uint ConflictExceptionBase = 2001000000;

        #region AlreadyStartedException (code: 20010010)
        /// <summary>
        /// AlreadyStartedException exception start.
        /// </summary>
        public const uint AlreadyStartedExceptionBase = 2001001000;

        /// <summary>
        /// Package recall already has been started.
        /// </summary>
        public const uint AlreadyStartedPackageRecall = 2001001001;

        /// <summary>
        /// Package cancel already has been started.
        /// </summary>
        public const uint AlreadyStartedPackageCancel = 2001001002;

        /// <summary>
        /// Issue task already has been started.
        /// </summary>
        public const uint AlreadyStartedIssueTask = 2001001003;

        /// <summary>
        /// AlreadyStartedException exception end.
        /// </summary>
        public const uint AlreadyStartedExceptionEnd = 2001001999;

        #endregion

        #region AlreadyLockedException (code: 20010020)
        /// <summary>
        /// AlreadyLockedException exception start.
        /// </summary>
        public const uint AlreadyLockedExceptionBase = 2001002000;

        /// <summary>
        /// Entity already locked.
        /// </summary>
        public const uint AlreadyLockedEntity = 2001002001;

        /// <summary>
        /// AlreadyLockedException exception end.
        /// </summary>
        public const uint AlreadyLockedExceptionEnd = 2001002999;

        #endregion

        #region AlreadyCompletedException (code: 20010030)
        /// <summary>
        /// AlreadyCompletedException exception start.
        /// </summary>
        public const uint AlreadyCompletedExceptionBase = 2001003000;

        /// <summary>
        /// Enable project is already completed.
        /// </summary>
        public const uint AlreadyCompletedEnableProject = 2001003001;

        /// <summary>
        /// Disable project is already completed.
        /// </summary>
        public const uint AlreadyCompletedDisableProject = 2001003002;

        /// <summary>
        /// Issue is already completed.
        /// </summary>
        public const uint AlreadyCompletedIssue = 2001003003;

        /// <summary>
        /// Package recall is already completed.
        /// </summary>
        public const uint AlreadyCompletedPackageRecall = 2001003004;

        /// <summary>
        /// Acknowledge outgoing is already completed.
        /// </summary>
        public const uint AlreadyCompletedAcknowledgeOutgoing = 2001003005;

        /// <summary>
        /// Register project is already completed.
        /// </summary>
        public const uint AlreadyCompletedRegisterProject = 2001003006;

        /// <summary>
        /// Acknowledge incoming is already completed.
        /// </summary>
        public const uint AlreadyCompletedAcknowledgeIncoming = 2001003007;

        /// <summary>
        /// Request answer review is already completed.
        /// </summary>
        public const uint AlreadyCompletedRequestAnswerReview = 2001003008;

        /// <summary>
        /// Package respond is already completed.
        /// </summary>
        public const uint AlreadyCompletedPackageRespond = 2001003009;

        /// <summary>
        /// Package Reject is already completed.
        /// </summary>
        public const uint AlreadyCompletedPackageReject = 2001003010;

        /// <summary>
        /// Package Receive is already completed.
        /// </summary>
        public const uint AlreadyCompletedPackageReceived = 2001003011;

        /// <summary>
        /// AlreadyCompletedException exception end.
        /// </summary>
        public const uint AlreadyCompletedExceptionEnd = 2001003999;

        #endregion

        #region AlreadyExistsException (code: 20010040)
        /// <summary>
        /// AlreadyExistsException exception start.
        /// </summary>
        public const uint AlreadyExistsExceptionBase = 2001004000;

        /// <summary>
        /// AlreadyExistsException exception end.
        /// </summary>
        public const uint AlreadyExistsExceptionEnd = 2001004999;

        #endregion

        #region DataChanged Exception (code: 20010050)
        /// <summary>
        /// DataChangedException exception start.
        /// </summary>
        public const uint DataChangedExceptionBase = 2001005000;

        /// <summary>
        /// Blob data has changed.
        /// </summary>
        public const uint BlobChanged = 2001005001;

        /// <summary>
        /// Recipient data has changed.
        /// </summary>
        public const uint RecipientChanged = 2001005002;

        /// <summary>
        /// DataChangedException exception end.
        /// </summary>
        public const uint DataChangedExceptionEnd = 2001005999;

        #endregion

        /// <summary>
        /// ConflictException exception end.
        /// </summary>
        public const uint ConflictExceptionEnd = 2001999999;

        #endregion

        #region Issue Exception (code: 2002)

        /// <summary>
        /// Issue exception start.
        /// </summary>
        public const uint IssueExceptionBase = 2002000000;

        #region IssueUnexpectedError Exception (code: 20020000)

        /// <summary>
        /// IssueUnexpectedError exception start.
        /// </summary>
        public const uint IssueUnexpectedError = 2002000001;

        #endregion

        #region IssueTimeout Exception (code: 20020001)

        /// <summary>
        /// IssueTimeout exception start.
        /// </summary>
        public const uint IssueTimeout = 2002000002;

        #endregion

        #region IssueErrorOnSending Exception (code: 20020002)

        /// <summary>
        /// IssueErrorOnSending exception start.
        /// </summary>
        public const uint IssueErrorOnSending = 2002000003;

        #endregion

        /// <summary>
        /// Issue exception end.
        /// </summary>
        public const uint IssueExceptionEnd = 2002999999;

        #endregion

        #region Access token (code: 2003)

        /// <summary>
        /// Access token exception start.
        /// </summary>
        public const uint AccessTokenExceptionBase = 2003000000;

        #region Participant conflict (code: 20030000)

        /// <summary>
        /// Participant conflict start.
        /// </summary>
        public const uint ParticipantConflict = 2003000001;

        #endregion

        #region Project Deleted (code: 20030000)

        /// <summary>
        /// Project deleted.
        /// </summary>
        public const uint ProjectDeleted = 2003000002;

        #endregion

        /// <summary>
        /// Access token exception end.
        /// </summary>
        public const uint AccessTokenExceptionEnd = 2003999999;

        #endregion

        #region Context resolve (code: 2004)

        /// <summary>
        /// BtsContextResolveExceptionBase exception start.
        /// </summary>
        public const uint BtsContextResolveExceptionBase = 2004000000;

        /// <summary>
        /// BtsContextResolveExceptionBase exception end.
        /// </summary>
        public const uint BtsContextResolveExceptionEnd = 2004999999;

        #endregion

        #region OperationFailedException Exception (code: 2005)
        /// <summary>
        /// OperationFailedExceptionBase exception start.
        /// </summary>
        public const uint OperationFailedExceptionBase = 2005000000;

        /// <summary>
        /// OperationFailedExceptionBase exception end.
        /// </summary>
        public const uint OperationFailedExceptionEnd = 2005999999;

        #endregion

        #region InstanceNotFound Exception (code: 2006)
        /// <summary>
        /// InstanceNotFoundException exception start.
        /// </summary>
        public const uint InstanceNotFoundExceptionBase = 2006000000;

        /// <summary>
        /// InstanceNotFoundException exception end.
        /// </summary>
        public const uint InstanceNotFoundExceptionEnd = 2006999999;

        #endregion

        #region InvalidConnectionInfo Exception (code: 2007)
        /// <summary>
        /// InvalidConnectionInfoException exception start.
        /// </summary>
        public const uint InvalidConnectionInfoExceptionBase = 2007000000;

        /// <summary>
        /// InvalidConnectionInfoException exception end.
        /// </summary>
        public const uint InvalidConnectionInfoExceptionEnd = 2007999999;
        #endregion
        #region ResourceNotExist Exception (code: 2008)

        /// <summary>
        /// ResourceNotExistException exception start.
        /// </summary>
        public const uint ResourceNotExistExceptionBase = 2008000000;

        /// <summary>
        /// ResourceNotExistException exception end.
        /// </summary>
        public const uint ResourceNotExistExceptionEnd = 2008999999;
        #endregion

        #region FailedToOpenExceptionBase Exception (code: 2009)

        /// <summary>
        /// FailedToOpenException exception start.
        /// </summary>
        public const uint FailedToOpenExceptionBase = 2009000000;

        /// <summary>
        /// FailedToOpenExceptionBase exception end.
        /// </summary>
        public const uint FailedToOpenExceptionEnd = 2009999999;

        #endregion

        #region AccessDeniedExceptionBase Exception (code: 2010)

        /// <summary>
        /// AccessDeniedExceptionBase exception start.
        /// </summary>
        public const uint AccessDeniedExceptionBase = 2010000000;

        /// <summary>
        /// AccessDeniedExceptionBase exception end.
        /// </summary>
        public const uint AccessDeniedExceptionEnd = 2010999999;

        #endregion

        #region PWDMServiceMaintenance Exception (code: 2011)

        /// <summary>
        /// PWDMServiceMaintenanceBase exception start.
        /// </summary>
        public const uint PWDMServiceMaintenanceBase = 2011000000;

        /// <summary>
        /// Exception thrown when PWDM is up and running, but in read only mode.
        /// In this mode, all confirms and GET requests work correctly, but everything else is blocked
        /// </summary>
        public const uint PWDMServiceMaintenanceReadOnly = 2011000001;

        /// <summary>
        /// Exception thrown when PWDM is down due to maintenance.
        /// All posts, gets, functions are currently unavailable.
        /// </summary>
        public const uint PWDMServiceMaintenanceDownForMaintenance = 2011000002;
        /// <summary>
        /// PWDMServiceMaintenanceBase exception end.
        /// </summary>
        public const uint PWDMServiceMaintenanceEnd = 2011999999;

        #endregion

        /// <summary>
        /// All enviroment exception end with this number.
        /// </summary>
        public const uint EnvironmentalExceptionEnd = 2999999999;
        #endregion

        #region DeveloperExceptions 30XX XXX XXX

        /// <summary>
        /// All dev exception start with this number.
        /// </summary>
        public const uint ProgrammerExceptionBase = 3000000000;

        #region OperationNotImplemented exception (code: 3001)

        /// <summary>
        /// OperationNotSupportedExceptionBase exception start.
        /// </summary>
        public const uint OperationNotSupportedExceptionBase = 3001000000;

        /// <summary>
        /// OperationNotSupportedExceptionBase exception end.
        /// </summary>
        public const uint OperationNotSupportedExceptionEnd = 3001999999;

        #endregion

        /// <summary>
        /// All dev exception end with this number.
        /// </summary>
        public const uint ProgrammerExceptionEnd = 3999999999;

        #endregion

        #endregion
    }
}
