namespace BTSTypes
{
    using System;
    using System.Linq;
    using Newtonsoft.Json;
    using System.Threading;
    using System.Threading.Tasks;
    using Newtonsoft.Json.Linq;
    using WSGSharp;
    using Microsoft.WindowsAzure.Storage.Blob;
    using Bentley.Bts.Exceptions;

    using System.Collections.Generic;
    using System.IO;
    using BRIRIBEX.Model.Enum;

    /// <summary>
    /// Operations hub, that enables performing all kind of operations in
    /// Supply Chain system. Instance is produced by any of suitable
    /// constructors.
    /// </summary>
    public interface IOperations : IDraftPackageOperations, ICorrespondenceQuestionOperations, IProjectDashboardOperations
    {
        /// <summary>
        /// Operation, that allows for acknowledgment of incoming
        /// package. Acknowledging is required sometimes by internal ITWO
        /// implementation and forbids any of two possible responses: Approve
        /// or Reject.
        /// </summary>
        Operations.IAcknowledgeIncomingPackageOperationClass AcknowledgeIncomingPackageOperation { get; }

        /// <summary>
        /// Marks, that current repository user acknowledged an incoming package.
        /// </summary>
        /// <param name="repositoryId">A repository identifier.</param>
        /// <param name="packageId">A package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        void AcknowledgeIncomingPackage(string repositoryId, Guid packageId, string authenticationToken = null);

        /// <summary>
        /// Add additional reviewers to responses of incoming package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingPageItemResponseIds">Incoming item responses ids that require additional reviewers.</param>
        /// <param name="responseDueDate">Date and time, when additional reviewers must give their answer by.</param>
        /// <param name="responseDueReminderDaysCount">Number of days to remind additional reviewers about
        /// the deadline of future replies.</param>
        /// <param name="message">Additional message to additional reviewers of selected incoming items.</param>
        /// <param name="participantIds">Project participants identifiers, that will be added as additional reviewers
        /// for selected incoming item responses.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Ids of responses, that have been assigned the selected relevant additional reviewers.</returns>
        Operations.AddAdditionalReviewersResponse AddAdditionalReviewers(
            string repositoryId,
            IEnumerable<Guid> incomingPageItemResponseIds,
            DateTime responseDueDate,
            int responseDueReminderDaysCount,
            string message,
            IEnumerable<Guid> participantIds,
            string authenticationToken = null);

        /// <summary>
        /// Add additional reviewers to responses of incoming package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingPageItemResponseIds">Incoming item responses ids that require additional reviewers.</param>
        /// <param name="responseDueDate">Date and time, when additional reviewers must give their answer by.</param>
        /// <param name="responseDueReminderDaysCount">Number of days to remind additional reviewers about
        /// the deadline of future replies.</param>
        /// <param name="message">Additional message to additional reviewers of selected incoming items.</param>
        /// <param name="reviewers">Reviewers, that will be added as additional reviewers
        /// for selected incoming item responses.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Ids of responses, that have been assigned the selected relevant additional reviewers.</returns>
        Operations.AddAdditionalReviewersV2Response AddAdditionalReviewersV2(
            string repositoryId,
            IEnumerable<Guid> incomingPageItemResponseIds,
            DateTime responseDueDate,
            int responseDueReminderDaysCount,
            string message,
            ICollection<Operations.ResponseReviewer> reviewers,
            string authenticationToken = null);

        /// <summary>
        /// Add additional advisors to a request for clarification incoming question recipient answer.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingRfiQuestionRecipientAnswerId">Identifier of incoming request for clarification
        /// question answer, that requires additional advisors.</param>
        /// <param name="responseDueDate">Date and time, when additional advisors must provide their answers by.</param>
        /// <param name="responseDueReminderDaysCount">Number of days to remind additional advisors about
        /// the deadline of future answer.</param>
        /// <param name="message">Additional message to additional advisors of selected incoming items.</param>
        /// <param name="participantIds">Project participants, that will be added as additional reviewers
        /// for request for clarification question recipient answer.</param>
        /// <param name="authenticationToken">Security token.</param>
        void AddAnswerAdvisors(
            string repositoryId,
            Guid incomingRfiQuestionRecipientAnswerId,
            DateTime responseDueDate,
            int responseDueReminderDaysCount,
            string message,
            IEnumerable<Guid> participantIds,
            string authenticationToken = null);

        /// <summary>
        /// Add additional advisors to a request for clarification incoming question recipient answer.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingRfiQuestionRecipientAnswerId">Identifier of incoming request for clarification
        /// question answer, that requires additional advisors.</param>
        /// <param name="responseDueDate">Date and time, when additional advisors must provide their answers by.</param>
        /// <param name="responseDueReminderDaysCount">Number of days to remind additional advisors about
        /// the deadline of future answer.</param>
        /// <param name="message">Additional message to additional advisors of selected incoming items.</param>
        /// <param name="advisors">advisors, that will be added as additional reviewers
        /// for request for clarification question recipient answer.</param>
        /// <param name="authenticationToken">Security token.</param>
        void AddAnswerAdvisorsV2(
            string repositoryId,
            Guid incomingRfiQuestionRecipientAnswerId,
            DateTime responseDueDate,
            int responseDueReminderDaysCount,
            string message,
            ICollection<Operations.RfiAdvisor> advisors,
            string authenticationToken = null);

        void AddExtractedFilesToPackage(string repositoryId, Guid packageId, Guid compressedFileId, Guid? folderId = null, string authenticationToken = null);

        /// <summary>
        /// Add incoming or outgoing packages to collection of archived packages.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingPackageIds">Incoming packages identifiers.</param>
        /// <param name="outgoingPackageIds">Outgoing packages identifiers.</param>
        /// <param name="unArchive">If true, the incoming and outgoing packages will be unarchived, otherwise they will be archived.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Archive operation response, that contains a number of successfully added incoming and outgoing packages.</returns>
        Operations.ArchiveResponse Archive(string repositoryId, IEnumerable<Guid> incomingPackageIds, IEnumerable<Guid> outgoingPackageIds, bool unArchive, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for cancellation of answer review request of package question recipient answer.
        /// </summary>
        Operations.ICancelAnswerReviewRequestOperationClass CancelAnswerReviewRequestOperation { get; }

        /// <summary>
        /// Cancel attaching an extracted .zip files to a package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="compressedFileId">A .zip file identifier, that contains extracted files.</param>
        /// <param name="authenticationToken">Security token.</param>
        void CancelExtract(string repositoryId, Guid packageId, Guid compressedFileId, string authenticationToken = null);

        Operations.CheckAddedExtractedFilesToPackageResponse.Info CheckAddedExtractedFilesToPackage(string repositoryId, Guid packageId, Guid compressedFileId, string authenticationToken = null);

        /// <summary>
        /// Check if new extracted files have been added to a package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="personUri">Uri of a person, whose imported files will be checked.</param>
        /// <param name="afterDate">Date and time, from which data is checked.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>New extracted files adding operation response.</returns>
        Operations.CheckAddedExtractedFilesToPackageResponse CheckAddedExtractedFilesToPackage(string repositoryId, Guid packageId, string personUri, DateTime? afterDate = null, string authenticationToken = null);

        /// <summary>
        /// Check if organization has an access to a database.
        /// </summary>
        /// <param name="ultimateReferenceId">Organization identifier.</param>
        /// <param name="dataLocationGuid">Database identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDb(Guid ultimateReferenceId, Guid dataLocationGuid, string authenticationToken = null);

        /// <summary>
        /// Check if organization has an access to a database.
        /// </summary>
        /// <param name="ultimateReferenceId">Organization identifier.</param>
        /// <param name="dataLocationGuid">Database identifier.</param>
        /// <param name="accessibleDbLocations">Identifiers of all databases, that this organization has access to.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDb(Guid ultimateReferenceId, Guid dataLocationGuid, out ICollection<Guid> accessibleDbLocations, string authenticationToken = null);

        /// <summary>
        /// Checks whether organization has an access to a database.
        /// </summary>
        /// <param name="ultimateReferenceId">Organization identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDb(Guid ultimateReferenceId, string authenticationToken = null);

        /// <summary>
        /// Checks whether organization has an access to a database.
        /// </summary>
        /// <param name="ultimateReferenceId">Organization identifier.</param>
        /// <param name="accessibleDbLocations">Identifiers of all databases, that this organization has access to.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDb(Guid ultimateReferenceId, out ICollection<Guid> accessibleDbLocations, string authenticationToken = null);

        /// <summary>
        /// Checks if organization has an access to a database.
        /// </summary>
        /// <param name="ultimateSiteId">Organization identifier.</param>
        /// <param name="dataLocationGuid">Database identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDbLegacy(string ultimateSiteId, Guid dataLocationGuid, string authenticationToken = null);

        /// <summary>
        /// Checks if organization has an access to a database.
        /// </summary>
        /// <param name="ultimateSiteId">Organization identifier.</param>
        /// <param name="dataLocationGuid">Database identifier.</param>
        /// <param name="accessibleDbLocations">Identifiers of all databases, that this organization has access to.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDbLegacy(string ultimateSiteId, Guid dataLocationGuid, out ICollection<Guid> accessibleDbLocations, string authenticationToken = null);

        /// <summary>
        /// Checks whether organization has an access to a database.
        /// </summary>
        /// <param name="ultimateSiteId">Organization identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDbLegacy(string ultimateSiteId, string authenticationToken = null);

        /// <summary>
        /// Checks whether organization has an access to a database.
        /// </summary>
        /// <param name="ultimateSiteId">Organization identifier.</param>
        /// <param name="accessibleDbLocations">Identifiers of all databases, that this organization has access to.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if organization has an access to selected database.</returns>
        bool CheckOrgDbLegacy(string ultimateSiteId, out ICollection<Guid> accessibleDbLocations, string authenticationToken = null);

        /// <summary>
        /// Checks whether a project exists.
        /// </summary>
        /// <param name="key">A BC key of the project.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Values, that indicate whether the project exists. If the connection is blocked, the project can't exist.</returns>
        Operations.CheckProjectResponse CheckProject(Guid key, string authenticationToken = null);

        /// <summary>
        /// Checks whether a DxM exists.
        /// </summary>
        /// <param name="repositoryId">A project repository identifier.</param>
        /// <param name="dxmId">A DxM identifier.</param>
        /// <param name="isNotificationRequired">A value indicating whether DxM receiver at main proxy should receive a message.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Response to the check operation, that reports, if and when a DxM has changed.</returns>
        Operations.CheckDxMResponse CheckDxM(string repositoryId, Guid dxmId, bool isNotificationRequired, string authenticationToken = null);

        /// <summary>
        /// Check, if project with specified id registered after user.
        /// </summary>
        /// <param name="key">A BC key of the repository.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True, if project already defined.</returns>
        bool CheckRepository(Guid key, string authenticationToken = null);
        void CompressDocuments(string repositoryId, Guid packageId, string authenticationToken = null);

        void CompressResponses(string repositoryId, Guid packageId, string authenticationToken = null);

        /// <summary>
        /// Must be called to inform server, that client has finished compression job.
        /// </summary>
        /// <param name="repositoryId">Package repository identifier.</param>
        /// <param name="packageId">Outgoing package identifier.</param>
        /// <param name="success">True, if operation has been finished successfully.</param>
        /// <param name="blobUri">Blob Uri containing zip file with documents.</param>
        /// <param name="compressType">Type of compression operation. "Documents" or "responses"</param>
        /// <param name="taskId">Task identifier assigned to archiving operation.</param>
        /// <param name="logErrorId">Log Error component identifier, if different that Requester tag (used for extraction)</param>
        /// <param name="authenticationToken">Security token.</param>
        void CompressSubmit(string repositoryId, Guid packageId, bool success, string blobUri, BRIRIBEX.Model.Enum.CompressType compressType, Guid? taskId = null, string logErrorId = null, string authenticationToken = null);

        /// <summary>
        /// Copy responses of forwarded packages into a single project.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="incomingPackageId">Incoming package identifier.</param>
        /// <param name="forwardedPackagesIds">Identifiers of packages that have been forwarded from an incoming package.</param>
        /// <param name="saveChanges">True, if responses must be saved in the database too. True, if responses shound't be copied.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.CopyForwardedResponsesResponse CopyForwardedResponses(string projectRepositoryId, Guid incomingPackageId, ICollection<Guid> forwardedPackagesIds, bool saveChanges = false, string authenticationToken = null);

        /// <summary>
        /// Copies cover letter tempaltes from one project to target
        /// project. Other project settings (Numbers, Classifications, etc)
        /// aren't copied.
        /// </summary>
        /// <param name="repository">Project repository</param>
        /// <param name="bcKey1">Target project ProjectWise context string. If
        /// it's Refrence Document App context string, target project must be
        /// inside a specified ProjectWise folder or be itself.</param>
        /// <param name="sourceProjectId">BC Key of the source project. A
        /// project which cover letter templates are copied from.</param>
        /// <param name="bcKey2">Target project ProjectWise context string.
        /// Same format as bcKey1.</param>
        /// <param name="targetProjectId">BC Key of the target project, where
        /// cover letter templates are copied to.</param>
        /// <param name="resetDefault">Reset default cover letter template
        /// inside target project, copying default from the source
        /// project.</param>
        /// <param name="authenticationToken">Security token.</param>
        void CopyProjectCoverLetterTemplates(Repository repository, string bcKey1, Guid sourceProjectId, string bcKey2, Guid targetProjectId, bool resetDefault, string authenticationToken = null);

        /// <summary>
        /// Copies project settings from source project.
        /// </summary>
        /// <param name="repositoryId">Project repository id.</param>
        /// <param name="sourceProjectUri">Source project uri.</param>
        /// <param name="answerReviewRequiredField">Defines if this settings should be copied.</param>
        /// <param name="attributeTemplateSets">Defines if this settings should be copied.</param>
        /// <param name="classifications">Defines if this settings should be copied.</param>
        /// <param name="coverLetterTemplates">Defines if this settings should be copied.</param>
        /// <param name="notifications">Defines if this settings should be copied.</param>
        /// <param name="numbering">Defines if this settings should be copied.</param>
        /// <param name="projectWiseStorage">Defines if this settings should be copied.</param>
        /// <param name="purposeTemplates">Defines if this settings should be copied.</param>
        /// <param name="schedulingSettings">Defines if this settings should be copied.</param>
        /// <param name="packageSubtypes">Defines if this settings should be copied.</param>
        /// <param name="enhancedVisibility">Defines if this settings should be copied.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.CopyProjectSetttingsResponse CopyProjectSettings(
            string repositoryId,
            string sourceProjectUri,
            CopyActionMergeable answerReviewRequiredField = CopyActionMergeable.None,
            CopyActionMergeable attributeTemplateSets = CopyActionMergeable.None,
            CopyActionMergeable classifications = CopyActionMergeable.None,
            CopyActionMergeable coverLetterTemplates = CopyActionMergeable.None,
            CopyActionMergeable notifications = CopyActionMergeable.None,
            CopyAction numbering = CopyAction.None,
            CopyAction projectWiseStorage = CopyAction.None,
            CopyActionMergeable purposeTemplates = CopyActionMergeable.None,
            CopyActionMergeable schedulingSettings = CopyActionMergeable.None,
            CopyActionMergeable packageSubtypes = CopyActionMergeable.None,
            CopyActionMergeable enhancedVisibility = CopyActionMergeable.None,
            string authenticationToken = null);


        /// <summary>
        /// Merges project settings with settings from source project.
        /// </summary>
        /// <param name="repositoryId">Project repository id.</param>
        /// <param name="sourceProjectUri">Source project uri.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.CopyProjectSetttingsResponse MergeProjectSettings(
            string repositoryId,
            string sourceProjectUri,
            string authenticationToken = null);


        /// <summary>
        /// Overwrites full project settings with settings from source project.
        /// </summary>
        /// <param name="repositoryId">Project repository id.</param>
        /// <param name="sourceProjectUri">Source project uri.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.CopyProjectSetttingsResponse OverwriteProjectSettings(
            string repositoryId,
            string sourceProjectUri,
            string authenticationToken = null);

        /// <summary>
        /// Creates a new project participant.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="canIssue">Participation ability to issue packages.</param>
        /// <param name="canReview">Participation ability to review packages.</param>
        /// <param name="canReviewAnswer">Participation ability to review package question answers.</param>
        /// <param name="canReceive">Participation ability to issue packages.</param>
        /// <param name="role">Project participant role.</param>
        /// <param name="roleTitle">A custom role title.</param>
        /// <param name="accountEmail">Account email of the added participant.</param>
        /// <param name="authenticationToken">Security token.</param>
        ProjectParticipant CreateProjectParticipant(
            string repositoryId, bool canIssue, bool canReview, bool canReviewAnswer, bool canReceive,
            ProjectParticipantRole role, string roleTitle, string accountEmail, string authenticationToken = null);

        /// <summary>
        /// Creates a new project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectParticiapants">Project participants to create.</param>
        /// <param name="sendNotifications">If true, new project participants will be notified.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Created project particpants.</returns>
        IEnumerable<Tuple<Operations.ProjectParticipantToCreate, ProjectParticipant>> CreateProjectParticipants(
            string repositoryId,
            IEnumerable<Operations.ProjectParticipantToCreate> projectParticiapants,
            bool sendNotifications,
            string authenticationToken = null);

        /// <summary>
        /// Creates a new project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectParticiapants">Project participants to create.</param>
        /// <param name="sendNotifications">If true, new project participants will be notified.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Created project particpants.</returns>
        IEnumerable<Tuple<Operations.ProjectParticipantToCreate, Operations.CreateProjectParticipantsOut>> CreateProjectParticipantsCore(
            string repositoryId,
            IEnumerable<Operations.ProjectParticipantToCreate> projectParticiapants,
            bool sendNotifications,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for delegation of incoming package recipient to another project participant.
        /// Normally the recipient have all rights for managing the package like manual packages and requests
        /// for clarification (RFI). This offers a possibility to delegate the person in charge for read and editing.
        /// </summary>
        Operations.IDelegateIncomingPackageRecipientOperationClass DelegateIncomingPackageRecipientOperation { get; }

        /// <summary>
        /// Removes DxM from the database (does not delete blob).
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">A DxM identifier to remove.</param>
        /// <param name="authenticationToken">Security token.</param>
        void DeleteDxm(string repositoryId, Guid id, string authenticationToken = null);

        /// <summary>
        /// Disable the project.
        /// </summary>
        /// <param name="repositoryId">Project repository id.</param>
        /// <param name="id">BC Key of the project.</param>
        /// <param name="authenticationToken">Security token.</param>
        void DisableProject(string repositoryId, Guid id, string authenticationToken = null);

        /// <summary>
        /// Cloud internal testing method, that makes GET/POST request with
        /// username and password to a server.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">Identifier.</param>
        /// <param name="cancel">Denies processing job.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.DummyPingResponse DummyPing(string repositoryId, Guid id, bool cancel, string authenticationToken = null);

        /// <summary>
        /// Cloud internal testing method. Starts process to generate package responses file.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">Identifier.</param>
        /// <param name="cancel">Denies processing job.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.DummyTestResponse DummyTest(string repositoryId, Guid id, bool cancel, string authenticationToken = null);

        /// <summary>
        /// Enable or disable invitation instant notifications.
        /// </summary>
        /// <param name="email">Account email address.</param>
        /// <param name="enable">True, if service should enable notifications.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.EnableInstantInviteNotificationsResponse EnableInstantInviteNotifications(string email, bool enable, string authenticationToken = null);

        /// <summary>
        /// Enable the project.
        /// </summary>
        /// <param name="repositoryId">Project repository id.</param>
        /// <param name="authenticationToken">Security token.</param>
        void EnableProject(string repositoryId, string authenticationToken = null);

        /// <summary>
        /// Finds all Incoming and Outgoing packages, that references specified object.
        /// </summary>
        /// <param name="repositoryName">Name of repository, that contains packages.</param>
        /// <param name="objectType">Object type, across which the package reference relationship is defined.</param>
        /// <param name="objectId">External Object Identifier, across which the package reference relationship is defined.</param>
        Operations.FindReferencedPackagesResponse FindReferencedPackages(string repositoryName, string objectType, string objectId);

        /// <summary>
        /// Forward specified incoming RFI (request for clarification) to
        /// project, where it will be handled as outgoing RFI.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingRfiId">Identifier of incoming RFI to forward.</param>
        /// <param name="authenticationToken">Security token.</param>
        OutgoingRFI ForwardIncomingRfi(string repositoryId, Guid incomingRfiId, string authenticationToken = null);

        /// <summary>
        /// Generates an attribute template file in XLS format.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, for which attribute template must be generated.</param>
        /// <param name="attributeTemplateIndex">Attribute template index, for which attribute template must be generated.
        /// Empty value specifies to generate a default (empty) template.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GenerateAttributeTemplateXls(string repositoryId, Guid projectId, int attributeTemplateIndex = 0, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for generation a MS Excel file with attribute defined in a given package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GeneratePackageAttributeTemplateXls(
            string repositoryId,
            Guid packageId,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for generation a cover letter of the package
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">Package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        void GenerateCoverLetter(string repositoryId, Guid id, string authenticationToken = null);

        /// <summary>
        /// Generate DxM template index.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GenerateDxMTemplateXls(string repositoryId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows sending testing notification email to
        /// target license email address.
        /// </summary>
        Operations.GenerateNotificationOperationResponse GenerateNotification(
            string repositoryId,
            string ticket,
            string authenticationToken = null);

        /// <summary>
        /// Send a notification.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="type">Notification type.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="participantId">Project participant identifier.</param>
        /// <param name="additionalData">Additional data.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GenerateNotificationOperationResponse GenerateNotification(
            string repositoryId,
            BRIRIBEX.Model.Enum.NotificationType type,
            Guid packageId,
            Guid? participantId = null,
            string additionalData = null,
            string authenticationToken = null);

        /// <summary>
        /// Generate Incoming, Outgoing package list MS Excel file.
        /// </summary>
        /// <param name="incomingPackages">Repository Incoming packages identifiers.</param>
        /// <param name="outgoingPackages">Repository Outgoing packages identifiers.</param>
        /// <param name="incomingPackagesFilter">Incoming packages filter, base64 encoded.</param>
        /// <param name="outgoingPackagesFilter">Outgoing packages filter, base64 encoded.</param>
        /// <param name="projectId">Current project identifier.</param>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GeneratePackagesInfoXlsResponse GeneratePackagesInfoXls(
            IEnumerable<Guid> incomingPackages,
            IEnumerable<Guid> outgoingPackages,
            string incomingPackagesFilter,
            string outgoingPackagesFilter,
            Guid projectId,
            string projectRepositoryId,
            string authenticationToken = null);

        Guid GeneratePackagesInfoXlsStart(
            IEnumerable<Guid> incomingPackages,
            IEnumerable<Guid> outgoingPackages,
            string incomingPackagesFilter,
            string outgoingPackagesFilter,
            Guid projectId,
            string projectRepositoryId,
            string authenticationToken = null);

        bool GeneratePackagesInfoXlsEnd(Guid processId, out string fileUrl, out string fileName, string authenticationToken = null);

        /// <summary>
        /// Generates a PWLink URI from supplied project and package ids.
        /// </summary>
        /// <param name="projectId">Local ProjectWise project id.</param>
        /// <param name="packageId">Local SupplyChain package id.</param>
        /// <param name="packageType">Navigation package option.</param>
        /// <param name="authenticationToken">Security token</param>
        /// <returns>Valid PWLink uri.</returns>
        string GeneratePweLink(Guid projectId, Guid packageId, NavigationPackage packageType, string authenticationToken = null);

        /// <summary>
        /// Generates a PWLink URI from supplied project and document ids.
        /// </summary>
        /// <param name="projectId">Local ProjectWise project id.</param>
        /// <param name="itemId">ProjectWise document ID.</param>
        /// <param name="authenticationToken">Security token</param>
        /// <returns>Valid PWLink uri.</returns>
        string GeneratePweLink(Guid projectId, Guid itemId, string authenticationToken = null);

        /// <summary>
        /// Create RFI (request for clarification) report file.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingPackages">Incoming packages to include in the report.</param>
        /// <param name="outgoingPackages">Outgoing packages to include in the report.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Response to the operation, that contains generated report file.</returns>
        Operations.GenerateRfiReportResponse GenerateRfiReport(string repositoryId, IReadOnlyCollection<Guid> incomingPackages, IReadOnlyCollection<Guid> outgoingPackages, string authenticationToken = null);

        Guid GenerateRfiReportStart(string repositoryId, IReadOnlyCollection<Guid> incomingPackages, IReadOnlyCollection<Guid> outgoingPackages, string authenticationToken = null);

        bool GenerateRfiReportEnd(Guid processId, out string fileUrl, out string fileName, string authenticationToken = null);

        /// <summary>
        /// Gets a default Project Id that should be used for the currently signed in user.
        /// </summary>
        /// <param name="inviteId">Invite Id.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetAcceptInviteDefaultProjectResponse GetAcceptInviteDefaultProject(Guid inviteId, string authenticationToken = null);

        /// <summary>
        /// Gets all project repository ids, that exist and are accessible.
        /// </summary>
        /// <param name="authenticationToken">Security token.</param>
        SortedSet<Guid> GetAllExistingProjectRepositoryIds(string authenticationToken = null);

        /// <summary>
        /// Gets information about projects, that current user owns (created).
        /// </summary>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.GetAllOwnedProjectsResponse.Project> GetAllOwnedProjects(string authenticationToken = null);

        /// <summary>
        /// Gets information about projects, that current user owns (created).
        /// </summary>
        /// <param name="authenticationToken">Security token.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        Task<ICollection<Operations.GetAllOwnedProjectsResponse.Project>> GetAllOwnedProjectsAsync(
            string authenticationToken = null,
            CancellationToken cancellationToken = default(CancellationToken));

        /// <summary>
        /// Gets asset wise configurations.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entityId">Package (Incoming, Outgoing) or Project Identifier.</param>
        /// <param name="entityType">Type of entity of which Asset Wise settings will be retrieved.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.AssetWiseConfiguration> GetAssetWiseConfigurations(
            string repositoryId,
            string entityId,
            BRIRIBEX.Model.Enum.AssetWiseConfigurationEntityType entityType,
            string authenticationToken = null);

        /// <summary>
        /// Gets assetWise configurations.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entityId">Package (Incoming, Outgoing) or Project Identifier.</param>
        /// <param name="entityType">Type of entity of which Asset Wise settings will be retrieved.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.AssetWiseConfiguration> GetAssetWiseConfigurations(
            string repositoryId,
            Guid entityId,
            BRIRIBEX.Model.Enum.AssetWiseConfigurationEntityType entityType,
            string authenticationToken = null);

        /// <summary>
        /// Gets an audit.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="auditedEntityId">A project item identifier to retrieve audit for.
        /// Either Incoming or Outgoing package identifier, or package response identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Operations.GetAuditResponse.AuditRecord> GetAudit(string repositoryId, Guid auditedEntityId, string authenticationToken = null);

        /// <summary>
        /// Gets a client announcement.
        /// </summary>
        /// <param name="projectId">Project Identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetClientAnnouncementResponse GetClientAnnouncement(Guid projectId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for retrieving RFI (request for
        /// clarification) question answer file contents.
        /// </summary>
        Operations.IGetCorrespondenceAnswerFileOperationClass GetCorrespondenceAnswerFileOperation { get; }

        /// <summary>
        /// Operation, that allows for retrieving RFI (request for
        /// clarification) question file contents.
        /// </summary>
        Operations.IGetCorrespondenceQuestionFileOperationClass GetCorrespondenceQuestionFileOperation { get; }

        /// <summary>
        /// Gets default notification settings for project participant role.
        /// </summary>
        /// <param name="repositoryId"> Project repository identifier. </param>
        /// <param name="notificationTypes"> Notification types. </param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Notification settings.</returns>
        IEnumerable<Operations.DefaultNotificationSetting> GetDefaultNotificationSettings(string repositoryId, IEnumerable<BRIRIBEX.Model.Enum.NotificationType> notificationTypes, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for editing a draft package.
        /// </summary>
        Operations.IDraftDraftPackageOperationClass GetDraftPackageOperation { get; }

        /// <summary>
        /// Gets incoming and outgoing packages, that have 'Draft' state.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="draftPackagesIds">Packages identifiers to retrieve, if null,
        /// all incoming and outgoing packages, that have 'Draft' state are retrieved.</param>
        /// <param name="listFilterType">Packages filter by the current user with specified roles.
        /// If null, then all available packages are included.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetDraftPackageListResponse GetDraftPackageList(string projectRepositoryId, IEnumerable<Guid> draftPackagesIds, PackageType? listFilterType = null, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for editing a draft package.
        /// </summary>
        Operations.IGetDraftPackageV2OperationClass GetDraftPackageV2Operation { get; }

        /// <summary>
        /// Gets project links.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="take">Max number of items to retrieve.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.GetExistingProjectLinks_ProjectLinkData> GetExistingProjectLinks(string projectRepositoryId, int? take = null, string authenticationToken = null);

        /// <summary>
        /// Gets an incoming package.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="incomingPackageId">Incoming package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetIncomingPackageResponse GetIncomingPackage(string projectRepositoryId, Guid incomingPackageId, string authenticationToken = null);

        /// <summary>
        /// Gets incoming packages.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="incomingPackagesIds">Packages identifiers to retrieve., if null,
        /// all incoming and outgoing packages, that have 'Draft' state are retrieved.</param>
        /// <param name="listFilterType">Packages filter by the current user with specified roles.
        /// If null, then all available packages are included.</param>
        /// <param name="packageStateFilter">If got packages be filtered by their workstate, specific or all except Archived workstates.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetIncomingPackageListResponse GetIncomingPackageList(
            string projectRepositoryId,
            IEnumerable<Guid> incomingPackagesIds,
            PackageType? listFilterType = null,
            PackageStateFilterType packageStateFilter = PackageStateFilterType.Archived | PackageStateFilterType.NotArchived,
            string authenticationToken = null);

        /// <summary>
        /// Gets an incoming package list.
        /// </summary>
        /// <param name="projectRepositoryId">The project repository identifier.</param>
        /// <param name="filter">The filter.</param>
        /// <param name="sort">The sort.</param>
        /// <param name="direction">The direction.</param>
        /// <param name="skip">The skip.</param>
        Operations.GetIncomingPackageListV2Response GetIncomingPackageListV2(
            string projectRepositoryId,
            PackageFilter filter,
            SortingColumn sort,
            SortingDirection direction,
            int? skip);

        /// <summary>
        /// Operation, that allows for retrieving incoming package.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="incomingPackageId">Incoming package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetIncomingPackageResponseV2 GetIncomingPackageV2(string projectRepositoryId, Guid incomingPackageId, string authenticationToken = null);

        /// <summary>
        /// Gets a link creator id.
        /// </summary>
        /// <param name="projectId">Project Identifier.</param>
        /// <param name="inviteId">Invite identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Link creator id.</returns>
        Operations.GetLinkCreatorIdResponse GetLinkCreatorId(string projectId, Guid inviteId, string authenticationToken = null);

        /// <summary>
        /// Gets information about linked projects.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.LinkedProjectInfo> GetLinkedProjectsInfo(string repositoryId, string authenticationToken = null);

        /// <summary>
        /// Gets or creates a project by the supplied BC key.
        /// </summary>
        /// <param name="key">BC key.</param>
        /// <param name="hostProjectKey">A a host project BC key.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>A created or located project instance.</returns>
        Project GetOrCreateProjectByBcKey(Guid key, Guid? hostProjectKey = null, string authenticationToken = null);

        /// <summary>
        /// Gets an outgoing package.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="outgoingPackageId">Outgoing package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetOutgoingPackageResponse GetOutgoingPackage(string projectRepositoryId, Guid outgoingPackageId, string authenticationToken = null);

        /// <summary>
        /// Gets outgoing packages.
        /// </summary>
        /// <param name="projectRepositoryId">Project repository identifier.</param>
        /// <param name="outgoingPackagesIds">Packages identifiers to retrieve, if null,
        /// all incoming and outgoing packages, that have 'Draft' state are retrieved.</param>
        /// <param name="listFilterType">Packages filter by the current user with specified roles.
        /// If null, then all available packages are included.</param>
        /// <param name="packageStateFilter">If got packages be filtered by their workstate, specific or all except Archived workstates.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetOutgoingPackageListResponse GetOutgoingPackageList(
            string projectRepositoryId,
            IEnumerable<Guid> outgoingPackagesIds,
            PackageType? listFilterType = null,
            PackageStateFilterType packageStateFilter = PackageStateFilterType.Archived | PackageStateFilterType.NotArchived,
            string authenticationToken = null);

        /// <summary>
        /// Gets a package audit.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Incoming or Outgoing package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Operations.PackageAuditRecord> GetPackageAudit(string repositoryId, Guid packageId, string authenticationToken = null);

        /// <summary>
        /// Gets package MS Excel information file with package conteinst (documents).
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package (incoming or outgoing) identifier.</param>
        /// <param name="isIncoming">True, if <paramref name="packageId"/> identifier refers to incoming package;
        /// false, if it refers to outgoing package.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GetPackageContentsFile(string repositoryId, Guid packageId, bool isIncoming, string authenticationToken = null);

        /// <summary>
        /// Gets post markup documents available in current requester's ProjectWise.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which post markup documents must be retrieved.</param>
        /// <param name="containerId">A container identifier.</param>
        /// <param name="itemId">An item identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        IReadOnlyCollection<Operations.GetPackagePdfDocumentsResponse.PdfDocument> GetPackagePdfDocuments(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null);

        /// <summary>
        /// Gets responses file of a given package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetPackageResponsesFileResponse GetPackageResponsesFile(string repositoryId, Guid packageId, string authenticationToken = null);

        /// <summary>
        /// Gets participants having access to Project other than direct project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which possible reviewers must be retrieved.</param>
        /// <param name="projectLinkId">Project link identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Operations.ParticipantInfo> GetExternalParticipants(string repositoryId, Guid projectId, Guid projectLinkId, string authenticationToken = null);

        /// <summary>
        /// Gets participants having access to Project other than direct project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which possible reviewers must be retrieved.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Operations.ParticipantInfo> GetExternalParticipants(string repositoryId, Guid projectId, string authenticationToken = null);

        /// <summary>
        /// Gets xfdf markup from a .pdf file available in current requester's ProjectWise.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which post markup documents must be retrieved.</param>
        /// <param name="containerId">A container identifier.</param>
        /// <param name="itemId">An item identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetPdfXfdfResponse GetPdfXfdf(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null);

        /// <summary>
        /// Gets possible additional reviewers for incoming package responses.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingPageItemResponseIds">Incoming item responses ids that require additional reviewers.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.GetPossibleAdditionalReviewers_ParticipantInfo> GetPossibleAdditionalReviewers(string repositoryId, IEnumerable<Guid> incomingPageItemResponseIds, string authenticationToken = null);

        /// <summary>
        /// Gets possible additional advisors for incoming package request for clarification question answer recipient.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="incomingRfiQuestionRecipientAnswerId">Incoming package request for clarification question answer
        /// recipient identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.GetPossibleAnswerAdvisors_ParticipantInfo> GetPossibleAnswerAdvisors(string repositoryId, Guid incomingRfiQuestionRecipientAnswerId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for fetching possible reviewers of package question recipient answer,
        /// that is ready to be reviewed.
        /// </summary>
        Operations.IGetPossibleAnswerReviewersOperationClass GetPossibleAnswerReviewersOperation { get; }

        /// <summary>
        /// Operation, that allows for fetching possible recipients participants
        /// for incoming package instance.
        /// </summary>
        Operations.IGetPossibleIncomingPackageRecipientsDelegatesOperationClass GetPossibleIncomingPackageRecipientsDelegatesOperation { get; }

        /// <summary>
        /// Gets possible package recipients, that can be currently
        /// associated with package. Only relevant direct or indirect
        /// participants are chosen as a result.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which possible recipients must be retrieved.</param>
        /// <param name="includeMyself">Determines, if logged user is to be included in a result.</param>
        /// <param name="includeHidden">Determines, if hidden project participants will be delivered.</param>
        /// <param name="pattern">Pattern, that lets filter received participants, if string is not empty and is not-null. Use * for wildcard.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Operations.PersonInfo> GetPossibleRecipients(
            string repositoryId,
            Guid projectId,
            bool includeMyself = false,
            bool includeHidden = false,
            string pattern = null,
            string authenticationToken = null);

        /// <summary>
        /// Gets project link data.
        /// </summary>
        /// <param name="key">BC project key.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetProjectByBcKeyOut GetProjectByBcKey(Guid key, string authenticationToken = null);

        /// <summary>
        /// Gets project link data.
        /// </summary>
        /// <param name="inviteKey">Bentley Connect project link identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetProjectLinkInviteData_ProjectLinkData GetProjectLinkInviteData(string inviteKey, string authenticationToken = null);

        /// <summary>
        /// Gets PW docs latest response.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which possible recipients must be retrieved.</param>
        /// <param name="fromDateTime">Beginning of period, from which PW docs request must be processed.</param>
        /// <param name="forced">If true, a request for PW docs must be performed regardless time delay between last such request.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetPwDocsResponseStatusResponse GetPwDocsResponseStatus(string repositoryId, Guid projectId, DateTime? fromDateTime, bool forced, string authenticationToken = null);

        ICollection<PWAttributeTypes.PWAttribute> GetPWProjectAttributes(Guid projectId, string authenticationToken = null);

        /// <summary>
        /// Gets data from existing package documents chain.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="externalId">Remote file external identifier.</param>
        /// <param name="type">Remote file type.</param>
        /// <param name="revision">Remote file revision.</param>
        /// <param name="altExternalId">File exernal identifier in PW.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetRelatedItemsInfoResponse GetRelatedItemsInfo(string repositoryId, string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int? revision = null, string altExternalId = null, string authenticationToken = null);

        Guid StartGetOrganizationWideRelatedItemsInfo(string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int? revision = null, string altExternalId = null, string authenticationToken = null);

        /// <summary>
        /// Gets data from existing package documents chain. This is useful in supplying operations to reference this
        /// documents.
        /// </summary>
        /// <param name="taskId">Process Identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.GetRelatedItemsInfoResponse FinishGetOrganizationWideRelatedItemsInfo(
            Guid taskId,
            string authenticationToken = null);

        /// <summary>
        /// Gets data from existing package documents chain. This is useful in supplying operations to reference this
        /// documents.
        /// </summary>
        /// <param name="externalId">Remote file external identifier.</param>
        /// <param name="type">Remote file type.</param>
        /// <param name="revision">Remote file revision.</param>
        /// <param name="altExternalId">File exernal identifier in PW.</param>
        /// <param name="authenticationToken">Security token.</param>
        Task<Operations.GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsync(string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int? revision = null, string altExternalId = null, string authenticationToken = null);

        /// <summary>
        /// Gets post markup documents available in current requester's ProjectWise.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Bentley Connect identifier of a project, from which post markup documents must be retrieved.</param>
        /// <param name="containerId">A container identifier.</param>
        /// <param name="itemId">An item identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        IReadOnlyCollection<Operations.GetRelatedVersionedDocumentsResponse.RelatedVersionedDocument> GetRelatedVersionedDocuments(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null);

        /// <summary>
        /// Gets a request for clarification answer file.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="fileId">Request for clarification (RFI) identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GetRfiAnswerFile(string repositoryId, Guid fileId, string authenticationToken = null);

        /// <summary>
        /// Gets a request for clarification question file.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="fileId">Request for clarification (RFI) identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        File GetRfiQuestionFile(string repositoryId, Guid fileId, string authenticationToken = null);

        /// <summary>
        /// Gets Supply Chain session URL associated with project, that is identified by repository and project externl Id.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="authenticationToken">Security token.</param>
        string GetServerlUrlByProject(string repositoryId, string authenticationToken = null);

        /// <summary>
        /// Gets SAS for blob Uri.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="externalObjectIdentifier">Package or response external object Id.</param>
        /// <param name="settingName">Setting name</param>
        /// <param name="authenticationToken">Security token.</param>
        Uri GetSettingsBlobUri(string repositoryId, string externalObjectIdentifier, string settingName, string authenticationToken = null);

        /// <summary>
        /// Gets single pending invite notification, if it exists.
        /// </summary>
        /// <param name="authenticationToken">Security token.</param>
        Operations.PendingInviteNotification GetSinglePendingInviteNotification(string authenticationToken = null);

        /// <summary>
        /// Copies package contents inside the package data structure.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="targetPath">Target path.</param>
        /// <param name="isIncoming">True, if it's an incoming package; false, if it's an outgoing package.</param>
        /// <param name="targetType">Target type.</param>
        /// <param name="targetLocationURI">Target URI.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.PackageItemInfo> ImportPackageContents(string repositoryId, Guid packageId, string targetPath, bool isIncoming, BRIRIBEX.Model.Enum.FileSourceType targetType, string targetLocationURI = null, string authenticationToken = null);

        /// <summary>
        /// Copies package contents inside the package data structure.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="targetPath">Target path.</param>
        /// <param name="isIncoming">True, if it's an incoming package; false, if it's an outgoing package; null to ignore.</param>
        /// <param name="targetType">Target type.</param>
        /// <param name="targetLocationURI">Target URI.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.ItemResponse> ImportPackageResponses(
            string repositoryId,
            Guid packageId,
            string targetPath,
            bool isIncoming,
            BRIRIBEX.Model.Enum.FileSourceType targetType,
            string targetLocationURI = null,
            string authenticationToken = null);

        /// <summary>
        /// Generates link between active project and project, that account with supplied email is assigned with.
        /// Before the service has been setup and project administrator email has been defined,
        /// there is no addressing for any project details and no services could be served.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="email">Account email address.</param>
        /// <param name="transactionId">If paid model is used, contains transqaction id.</param>
        /// <param name="inviterAgreedToPay">Account email address.</param>
        /// <param name="messageSubject">Optional, custom invitation subject.</param>
        /// <param name="messageBody">Optional, custom invitation body.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <remarks>Returns 409 Conflict, if e-mail address is registered for existing invite from another repository.</remarks>
        /// <exception cref="BtsException">Exception with PaymentRequired error code value, if transaction id is expected.</exception>
        ProjectLinkOrInvite InitiateLinkProjects(string repositoryId, string email, out string transactionId, bool inviterAgreedToPay = false, string messageSubject = null, string messageBody = null, string authenticationToken = null);

        /// <summary>
        /// Generates link between active project and project, that account with supplied email is assigned with.
        /// Before the service has been setup and project administrator email has been defined,
        /// there is no addressing for any project details and no services could be served.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="email">Account email address.</param>
        /// <param name="inviterAgreedToPay">Account email address.</param>
        /// <param name="messageSubject">Optional, custom invitation subject.</param>
        /// <param name="messageBody">Optional, custom invitation body.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <remarks>Returns 409 Conflict, if e-mail address is registered for existing invite from another repository.</remarks>
        /// <exception cref="BtsException">Exception with PaymentRequired error code value, if transaction id is expected.</exception>
        ProjectLinkOrInvite InitiateLinkProjects(string repositoryId, string email, bool inviterAgreedToPay = false, string messageSubject = null, string messageBody = null, string authenticationToken = null);

        /// <summary>
        /// Initiates issuing package services.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.TaskInformation> BeginIssue(string repositoryId, Guid packageId, string authenticationToken = null);


        /// <summary>
        /// Cancel issuing package services.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.TaskInformation> CancelIssue(string repositoryId, Guid packageId, string authenticationToken = null);


        /// <summary>
        /// Initiates issuing package services.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <param name="taskType"></param>
        /// <param name="taskId"></param>
        /// <param name="success"></param>
        /// <param name="notifyIssuer"></param>
        /// <param name="blobUri"></param>
        ICollection<Operations.TaskInformation> RespondIssueTask(string repositoryId, Guid packageId, IssueTaskType taskType, Guid taskId, bool success, bool notifyIssuer, string blobUri = null, string authenticationToken = null);


        /// <summary>
        /// Initiates issuing package services.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="authenticationToken">Security token.</param>
        ICollection<Operations.TaskInformation> CheckIssuingStatus(string repositoryId, Guid packageId, string authenticationToken = null);

        void ProcessExternalFiles(string repositoryId, Guid packageId, ICollection<Operations.ExternalFileMapping> packageItemIdToNewFileId, string authenticationToken = null);

        /// <summary>
        /// Join other user project, inheriting its configuration and supply chain.
        /// </summary>
        /// <param name="pendingInviteKey">A key of the pending invite.</param>
        /// <param name="acceptedInviteKey">A key of the previously accepted invite.</param>
        /// <param name="authenticationToken">Security token.</param>
        void JoinExistingLink(Guid pendingInviteKey, Guid acceptedInviteKey, string authenticationToken = null);

        /// <summary>
        /// Join other user supply chain.
        /// </summary>
        /// <param name="pendingInviteKey">A key of the pending invite.</param>
        /// <param name="targetProjectId">A BC key of the target project that should be joined to.</param>
        /// <param name="authenticationToken">Security token.</param>
        void JoinSupplyChain(Guid pendingInviteKey, Guid targetProjectId, string authenticationToken = null);

        /// <summary>
        /// Accept link project invitation.
        /// </summary>
        /// <param name="inviterBentleyConnectKey">Inviter project's Bentley Connect key.</param>
        /// <param name="invitationId">Invitation id.</param>
        /// <param name="linkingProjectBentleyConnectKeys">linking Project's Bentley Connect keys.</param>
        /// <param name="authenticationToken">Security token.</param>
        IList<ProjectLink> AcceptLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, IList<string> linkingProjectBentleyConnectKeys, string authenticationToken = null);

        /// <summary>
        /// Accept link project invitation.
        /// </summary>
        /// <param name="inviterBentleyConnectKey">Inviter project's Bentley Connect key.</param>
        /// <param name="invitationId">Invitation id.</param>
        /// <param name="linkingProjectBentleyConnectKey">linking Project's Bentley Connect key.</param>
        /// <param name="authenticationToken">Security token.</param>
        ProjectLink AcceptLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, string linkingProjectBentleyConnectKey, string authenticationToken = null);

        /// <summary>
        /// Rejects link project invitation.
        /// </summary>
        /// <param name="inviterBentleyConnectKey">Inviter project's Bentley Connect key.</param>
        /// <param name="invitationId">Invitation id.</param>
        /// <param name="authenticationToken">Security token.</param>
        void RejectLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, string authenticationToken = null);

        /// <summary>
        /// Merge notification settings with the other settings of the same type
        /// represented in the other supplhy chains.
        /// </summary>
        /// <param name="repositoryId">The project id.</param>
        /// <param name="notificationSetting">The setting to merge with.</param>
        /// <param name="authenticationToken">Security token.</param>
        void MergeWithProjectNotificationSettings(
            string repositoryId, Operations.NotificationSetting notificationSetting, string authenticationToken = null);


        /// <summary>
        /// Operation that recalls (cancels before receiving) the package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="comment">Comment.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.RecallResponse Recall(string repositoryId, Guid packageId, string comment, string authenticationToken = null);

        /// <summary>
        /// Rejects an outgoing package.
        /// </summary>
        /// <param name="repositoryId">Package repository id.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="comment">Comment.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.RejectResponse Reject(string repositoryId, Guid packageId, string comment, string authenticationToken = null);

        /// <summary>
        /// Rejects outgoing package response review.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">Outgoing package item response id.</param>
        /// <param name="comment">Comment.</param>
        /// <param name="authenticationToken">Security token.</param>
        void RejectReview(string repositoryId, Guid id, string comment, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for request of answer review of package question recipient answer.
        /// </summary>
        Operations.IRequestAnswerReviewOperationClass RequestAnswerReviewOperation { get; }

        /// <summary>
        /// Creates a task, which starts service to communicate with other than bentley email service.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="conversationId">Conversation id.</param>
        /// <param name="authenticationToken">Security token.</param>
        void RespondServiceCommunicator(string repositoryId, Guid conversationId, string authenticationToken = null);

        /// <summary>
        /// Cancel of service communication.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="conversationId">Conversation id.</param>
        /// <param name="authenticationToken">Security token.</param>
        void CancelServiceCommunication(string repositoryId, Guid conversationId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving/update a request for clarification (RFI) draft.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of package.</returns>
        Guid SaveCorrespondenceDraft(string repositoryId, Operations.SaveCorrespondenceDraftRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving a request for clarification (RFI) response.
        /// </summary>
        Operations.ISaveCorrespondenceResponseClass SaveCorrespondenceResponse { get; }

        /// <summary>
        /// Operation, that allows for saving/update a request for clarification (RFI) draft.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of package.</returns>
        Guid SaveRfiDraft(string repositoryId, Operations.SaveRfiDraftRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving/update a draft package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of package.</returns>
        Guid SaveDraft(string repositoryId, Operations.SaveDraftRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving/update a draft package.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of process.</returns>
        Guid SaveDraftBegin(string repositoryId, Operations.SaveDraftRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving/update a draft package.
        /// </summary>
        /// <param name="processId">Process identifier.</param>
        /// <param name="response">Package identifier if process was completed successfully.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>True if the process has ended, otherwise false.</returns>
        bool SaveDraftTryComplete(Guid processId, out Guid? response, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving item file bindings.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of package.</returns>
        Operations.SaveFileBindingsResponse SaveFileBindings(string repositoryId, Operations.SaveFileBindingsRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Possible additional reviewers identifiers</returns>
        Operations.SaveProjectParticipantsResponse SaveProjectParticipants(string repositoryId, Operations.SaveProjectParticipantsRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Id of process.</returns>
        Guid SaveProjectParticipantsBegin(string repositoryId, Operations.SaveProjectParticipantsRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="processId">Process identifier.</param>
        /// <param name="response">Response with result.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Result information.</returns>
        bool SaveProjectParticipantsTryEnd(string repositoryId, Guid processId, out Operations.SaveProjectParticipantsResponse response, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving project participants.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="request">Save operation request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <param name="getPollingInterval">Interval function by call index.</param>
        /// <param name="cancellationToken">A cancellation token system type.</param>
        /// <returns>Possible additional reviewers identifiers response.</returns>
        Task<Operations.SaveProjectParticipantsResponse> SaveProjectParticipantsWithPollingAsync(
            string repositoryId,
            Operations.SaveProjectParticipantsRequest request,
            string authenticationToken = null,
            Func<uint, TimeSpan> getPollingInterval = null,
            CancellationToken cancellationToken = default(CancellationToken));

        /// <summary>
        /// Operation, that allows for setting answer context and metadata, that are required before package issuing.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="answerId">Package item response answer identifier.</param>
        /// <param name="text">Package item response answer text.</param>
        /// <param name="prelim">Package item response answer preliminary flag.</param>
        /// <param name="added">Added attachment references.</param>
        /// <param name="removed">Removed attachment references.</param>
        /// <param name="propertiesToCreateOrUpdate">Package properties, that should be created or updated.</param>
        /// <param name="propertiesToDelete">Package properties identifiers, that should be removed.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SaveQuestionAnswer(string repositoryId, Guid answerId,
            string text,
            bool prelim,
            ICollection<Operations.AttachmentToAdd> added,
            ICollection<Operations.AttachmentToRemove> removed,
            ICollection<Operations.Property> propertiesToCreateOrUpdate,
            ICollection<Guid> propertiesToDelete,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving package item responses.
        /// (Optional field might be set to null value: Price, Currency, Manufacturer, Part Id,
        /// Lead Time and Comments).
        /// </summary>
        Operations.ISaveResponsesOperationClass SaveResponsesOperation { get; }

        /// <summary>
        /// Operation, that allows for saving package item responses.
        /// (Optional field might be set to null value: Price, Currency, Manufacturer, Part Id,
        /// Lead Time and Comments).
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package id.</param>
        /// <param name="added">Added responses.</param>
        /// <param name="removed">Removed responses.</param>
        /// <param name="modified">Modified responses.</param>
        /// <param name="forwardedResponses">Forwarded responses.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SaveResponses(
            string repositoryId,
            Guid packageId,
            ICollection<Operations.ResponseChangeSet> added = null,
            ICollection<Operations.ResponseChangeSet> removed = null,
            ICollection<Operations.ResponseChangeSet> modified = null,
            ICollection<Operations.ForwardedResponseCommitment> forwardedResponses = null,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving package item responses.
        /// (Optional field might be set to null value: Price, Currency, Manufacturer, Part Id,
        /// Lead Time and Comments).
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package id.</param>
        /// <param name="added">Added responses.</param>
        /// <param name="removed">Removed responses.</param>
        /// <param name="modified">Modified responses.</param>
        /// <param name="forwardedResponses">Forwarded responses.</param>
        /// <param name="authenticationToken">Security token.</param>
        Guid SaveResponsesStart(
            string repositoryId,
            Guid packageId,
            ICollection<Operations.ResponseChangeSet> added = null,
            ICollection<Operations.ResponseChangeSet> removed = null,
            ICollection<Operations.ResponseChangeSet> modified = null,
            ICollection<Operations.ForwardedResponseCommitment> forwardedResponses = null,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for saving package item responses.
        /// (Optional field might be set to null value: Price, Currency, Manufacturer, Part Id,
        /// Lead Time and Comments).
        /// </summary>
        /// <param name="processId">Process id.</param>
        /// <param name="authenticationToken">Security token.</param>
        bool SaveResponsesEnd(Guid processId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for sending RFI draft.
        /// </summary>
        Operations.ISendCorrespondenceResponseClass SendCorrespondenceResponse { get; }

        /// <summary>
        /// Sends package to specific review participant.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="id">Outgoing package id.</param>
        /// <param name="participantId">Project participant identifier to send the package to.</param>
        /// <param name="comment">Additional message from reviewer to send.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SendForReview(string repositoryId, Guid id, Guid participantId, string comment, string authenticationToken = null);

        /// <summary>
        /// Marks package question recipient answer as ready, that is, it can be later reviewed by selected
        /// package question recipient answer reviewers.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="questionRecipientAnswerId">Package question recipient answer id, that should be sent.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SendQuestionAnswer(string repositoryId, Guid questionRecipientAnswerId, string authenticationToken = null);

        /// <summary>
        /// Sends incoming package question answer reaction, that is decision if incoming item response review has been
        /// accepted or rejected by outgoing package question recipient answer reviewers. If this reaction type, is 'Accepted'
        /// then incoming item response preliminary flag is removed. Otherwise the response must be corrected and outgoing
        /// package question recipient answer must be submitted again.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="questionAnswerId">Incoming package question answer id, that must be reviewed.</param>
        /// <param name="reactionType">Incoming package question answer review reaction.</param>
        /// <param name="reactionText">Incoming package question answer review optional reaction text.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SendQuestionAnswerReaction(string repositoryId, Guid questionAnswerId, PackageQuestionAnswerReactionType reactionType, string reactionText = null, string authenticationToken = null);

        /// <summary>
        /// Sends incoming package question answer reaction, that is decision if incoming item response review has been
        /// accepted or rejected by outgoing package question recipient answer reviewers. If this reaction type, is 'Accepted'
        /// then incoming item response preliminary flag is removed. Otherwise the response must be corrected and outgoing
        /// package question recipient answer must be submitted again.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="questionAnswerId">Incoming package question answer id, that must be reviewed.</param>
        /// <param name="reactionType">Incoming package question answer review reaction.</param>
        /// <param name="reactionText">Incoming package question answer review optional reaction text.</param>
        /// <param name="newResponseDueDate">Date when response is expected when answer review is rejected.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SendQuestionAnswerReactionV2(
            string repositoryId,
            Guid questionAnswerId,
            PackageQuestionAnswerReactionType reactionType,
            string reactionText = null,
            DateTime? newResponseDueDate = null,
            string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for sending package question answer review response.
        /// </summary>
        Operations.ISendQuestionAnswerReviewResponseOperationClass SendQuestionAnswerReviewResponseOperation { get; }

        /// <summary>
        /// Sends responses of the package to `Issued` state.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Package identifier.</param>
        /// <param name="responseIds">Responses identifiers to send (leave empty to send all responses of the package).</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<IncomingPackageItemResponse> SendResponses(string repositoryId, Guid packageId, IEnumerable<Guid> responseIds = null, string authenticationToken = null);

        /// <summary>
        /// Send shares notification.
        /// </summary>
        Operations.ISendShareNotificationsOperationClass SendShareNotificationsOperation { get; }


        /// <summary>
        /// Sends testing notification email to target license email
        /// address.
        /// </summary>
        Operations.ISendTestNotificationOperationClass SendTestNotificationOperation { get; }

        void SetExtractFilesErrorProcessed(string repositoryId, Guid packageId, string logErrorId, string authenticationToken = null);

        /// <summary>
        /// Repositions project purpose responses.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Identifiers of responses, whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Guid> ReorderProjectPurposeResponses(string repositoryId, IEnumerable<Guid> entities, string authenticationToken = null);

        /// <summary>
        /// Repositions project purpose responses.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Responses whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<ProjectPurposeResponse> Reorder(string repositoryId, IEnumerable<ProjectPurposeResponse> entities, string authenticationToken = null);

        /// <summary>
        /// Repositions project purpose within a project.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Identifiers of purposes, whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Guid> ReorderProjectPurposes(string repositoryId, IEnumerable<Guid> entities, string authenticationToken = null);

        /// <summary>
        /// Repositions project purpose within a project.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Purposes whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<ProjectPurpose> Reorder(string repositoryId, IEnumerable<ProjectPurpose> entities, string authenticationToken = null);

        /// <summary>
        /// Sets references as DxM raster.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="projectId">Project identifier.</param>
        /// <param name="fileId">File identifier.</param>
        /// <param name="validate">If true, an attempt to select the whole DxM should be performed.</param>
        /// <param name="authenticationToken">Security token.</param>
        Operations.SetDxMResponse SetDxM(string repositoryId, Guid projectId, Guid fileId, bool validate = false, string authenticationToken = null);

        /// <summary>
        /// Repositions project set item attribute templates.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Identifiers of attribute templates, whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<Guid> ReorderProjectSetItemAttributeTemplates(string repositoryId, IEnumerable<Guid> entities, string authenticationToken = null);

        /// <summary>
        /// Repositions project set item attribute templates.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">Attribute templates whose indexes must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<ProjectSetItemAttributeTemplate> Reorder(string repositoryId, IEnumerable<ProjectSetItemAttributeTemplate> entities, string authenticationToken = null);

        /// <summary>
        /// Reorder relative subtype AttributeTemplates.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="entities">PackageSubtypeTemplates whose positions must be set.</param>
        /// <param name="authenticationToken">Security token.</param>
        IEnumerable<PackageSubtypeTemplate> ReorderSubtypeAttributeTemplates(string repositoryId, ICollection<Guid> entities, string authenticationToken = null);

        /// <summary>
        /// Must be called to inform server, that client has finished generating of a cover letter.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="packageId">Outgoing package identifier.</param>
        /// <param name="success">True, if operation has been finished successfully.</param>
        /// <param name="blobUri">Block blob Uri pointing to the generated cover letter.</param>
        /// <param name="taskId">Task identifier assigned to cover letter generation.</param>
        /// <param name="logErrorId">Log Error component identifier, if different that Requester tag (used for extraction)</param>
        /// <param name="errorMessage">Error message if operation has failed.</param>
        /// <param name="authenticationToken">Security token.</param>
        void SubmitCoverLetter(string repositoryId, Guid packageId, bool success, string blobUri, Guid? taskId = null, string logErrorId = null, string errorMessage = null,
            string authenticationToken = null);

        void SyncPWProjectAttributes(ICollection<PWAttributeTypes.PWAttribute> attributes, Guid projectId, string authenticationToken = null);

        /// <summary>
        /// Unlocks response content, so that it becomes read-only.
        /// </summary>
        /// <param name="repositoryId">Package repository id.</param>
        /// <param name="packageId">Outgoing package id.</param>
        /// <param name="responseId">Outgoing package item response id.</param>
        /// <param name="authenticationToken">Security token.</param>
        OutgoingPackageItemResponse UnlockResponse(string repositoryId, Guid packageId, Guid responseId, string authenticationToken = null);

        /// <summary>
        /// Upgrades a service after upgrade using an upgrade package.
        /// </summary>
        /// <param name="request">Upgrade service request.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Response to upgrade service operation.</returns>
        Operations.UpgradeServiceResponse UpgradeService(Operations.UpgradeServiceRequest request, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for intialization of a new file transfer
        /// operation. There are a few steps, that are performed after the
        /// call to this operation:
        /// * server returns a URI, that is hosting temporary file storage,
        /// that can be accessed by requester (each call to this method
        /// should lead to an allocation of a new URI in form
        /// BlobEndpoint/ContainerName/Directory/BlobName,
        /// * any number of POST requests can be issued for a single
        /// reserved URI, only the last POST request will be handled by a
        /// server,
        /// * when a single POST request is positively finished, server
        /// will conclude transaction, moving file to contents. </summary>
        Operations.IUploadEndOperationClass UploadEndOperation { get; }

        /// <summary>
        /// Operation, that allows for uploading a file. This have the drawback of uploading the content twice to but allows
        /// a little bit higher file names and hides the dificulties required to upload directly to BLOB.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="uploadTransactionId">Upload transaction identifier.</param>
        /// <param name="fileName">Name of uploaded file.</param>
        /// <param name="authenticationToken">Security token.</param>
        File UploadEnd(string repositoryId, string uploadTransactionId, string fileName, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for intialization of a new file transfer operation. There are a few steps, that are performed
        /// after operation invocation:
        /// 1. Server returns a BLOB endpoint URI, that is hosting temporary file storage, that can be accessed by requester.
        /// 2. Operation is followed by POST requests issued for returned BLOB endpoint URI; only the last POST request will be
        ///    handled by server.
        /// 3. When a single POST request is positively finished, server will conclude transaction, moving file to contents.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <returns>Response containing URI to which file must be uploaded.</returns>
        Operations.UploadStartOut UploadStart(string repositoryId, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for intialization of a new file transfer operation. There are a few steps, that are performed
        /// after operation invocation:
        /// 1. Server returns a BLOB endpoint URI, that is hosting temporary file storage, that can be accessed by requester.
        /// 2. Operation is followed by POST requests issued for returned BLOB endpoint URI; only the last POST request will be
        ///    handled by server.
        /// 3. When a single POST request is positively finished, server will conclude transaction, moving file to contents.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="transactionTimeSpan">The time for which operation result will be available.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <returns>Response containing URI to which file must be uploaded.</returns>
        Operations.UploadStartOut UploadStart(string repositoryId, TimeSpan? transactionTimeSpan, string authenticationToken = null);

        /// <summary>
        /// Operation, that allows for intialization of a new file transfer operation. There are a few steps, that are performed
        /// after operation invocation:
        /// 1. Server returns a BLOB endpoint URI, that is hosting temporary file storage, that can be accessed by requester.
        /// 2. Operation is followed by POST requests issued for returned BLOB endpoint URI; only the last POST request will be
        ///    handled by server.
        /// 3. When a single POST request is positively finished, server will conclude transaction, moving file to contents.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier.</param>
        /// <param name="transactionTimeSpan">The time for which operation result will be available.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <param name="uploadedFilesCount">Amount of uploaded files</param>
        /// <returns>Response containing Uri to which file must be uploaded for every uploaded file.</returns>
        ICollection<Operations.UploadStartOut> UploadStart(string repositoryId, int uploadedFilesCount, TimeSpan? transactionTimeSpan = null, string authenticationToken = null);
    }
}
