using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System.Net.Http;

namespace BTSTypes
{
  public partial class Operations : IOperations
    {
    /// <summary>
    /// Imports the contents of a package.
    /// </summary>
    /// <param name="repositoryId">The ID of the exchange repository that contains the content.</param>
    /// <param name="packageId">The ID of the package to import.</param>
    /// <param name="targetPath">The path to an existing folder in the target cloud storage that the contents of the package are to be imported to.</param>
    /// <param name="isIncoming">Whether the contents should be imported to incoming hub.</param>
    /// <param name="targetType">The <see cref="FileSourceType" /> of the target file location URI.</param>
    /// <param name="targetLocationURI">The target URI of a cloud storage location within a client to which the contents are to be imported.</param>
    /// <param name="authenticationToken">The authentication token used for this operation.</param>
    /// <returns>The package import summary information.</returns>
    public ICollection<PackageItemInfo> ImportPackageContents(string repositoryId, Guid packageId, string targetPath, bool isIncoming, FileSourceType targetType, string targetLocationURI = null, string authenticationToken = null)
    {
      ImportPackageContentsRequest request;
      request = m_client.Create(new ImportPackageContentsRequest(){PackageId = packageId, IsIncoming = isIncoming, TargetPath = targetPath, TargetType = targetType, TargetLocationURI = targetLocationURI}, x => new {x.PackageId, x.IsIncoming, x.TargetPath, x.TargetType, x.TargetLocationURI}, x => new {Items = x.Response.Items.Select(i => new { i, i.File, ItemAttributes = i.ItemAttributes.Select(a => a)})}, repositoryId, authenticationToken);

      if (request.Response != null)
        return request.Response.Items;

      return null;
    }

    /// <summary>
    /// Import the response of a package.
    /// </summary>
    /// <param name="repositoryId">The ID of the exchange repository that contains the content.</param>
    /// <param name="packageId">The ID of the package to import response files for.</param>
    /// <param name="targetPath">The path to an existing folder in the target cloud storage that the responses are to be imported to.</param>
    /// <param name="isIncoming">Whether the contents should be imported to incoming hub.</param>
    /// <param name="targetType">The <see cref="FileSourceType" /> of the target file location URI.</param>
    /// <param name="targetLocationURI">The target URI of a cloud storage location within a client to which the contents are to be imported.</param>
    /// <param name="authenticationToken">The authentication token used for this operation.</param>
    /// <returns>>The package import summary information.</returns>
    public ICollection<ItemResponse> ImportPackageResponses(string repositoryId, Guid packageId, string targetPath, bool isIncoming, FileSourceType targetType, string targetLocationURI = null, string authenticationToken = null)
    {
      ImportPackageResponsesRequest request;
      request = m_client.Create(new ImportPackageResponsesRequest() { PackageId = packageId, IsIncoming = isIncoming, TargetPath = targetPath, TargetType = targetType, TargetLocationURI = targetLocationURI }, x => new { x.PackageId, x.IsIncoming, x.TargetPath, x.TargetType, x.TargetLocationURI }, x => new { Items = x.Response.Responses.Select(i => new { i, i.ResponseType, Files = i.Files.Select(a => a) }) }, repositoryId, authenticationToken);

      if (request.Response != null)
        return request.Response.Responses;

      return null;
    }

        /// <summary>
        /// Initiates project linking using email address of the user that has the project to link.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="email">The email address of the other user that is to be included in the link.</param>
        /// <param name="transactionId">The id of the pending subscription.</param>
        /// <param name="inviterAgreedToPay">Inviter ccepted to pay if option is false.</param>
        /// <param name="messageSubject">The message subject.</param>
        /// <param name="messageBody">The message body.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>The <see cref="ProjectLink"/> associated with this operation and this connected AE domain; or, <c>null</c> if radiant has no record of which project is to be linked to.</returns>
        public ProjectLinkOrInvite InitiateLinkProjects(string repositoryId, string email, out string transactionId, bool inviterAgreedToPay = false, string messageSubject = null, string messageBody = null, string authenticationToken = null)
        {
            var request = new InitiateLinkProjectsRequest()
            {
                LinkRequestRecipientsEmail = email,
                MessageSubject = messageSubject,
                MessageBody = messageBody,
                InviterAgreedToPay = inviterAgreedToPay
            };

            request = m_client.Create(request, x => new { x.LinkRequestRecipientsEmail, x.MessageSubject, x.MessageBody, x.InviterAgreedToPay }, x => new { x.Response, x.Response.ProjectLink, x.Response.TransactionId }, repositoryId, authenticationToken);

            transactionId = request.Response.TransactionId;
            return request.Response.ProjectLink;
        }

        /// <summary>
        /// Initiates project linking using email address of the user that has the project to link.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="email">The email address of the other user that is to be included in the link.</param>
        /// <param name="inviterAgreedToPay">Inviter ccepted to pay if option is false.</param>
        /// <param name="messageSubject">The message subject.</param>
        /// <param name="messageBody">The message body.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>The <see cref="ProjectLink"/> associated with this operation and this connected AE domain; or, <c>null</c> if radiant has no record of which project is to be linked to.</returns>
        public ProjectLinkOrInvite InitiateLinkProjects(string repositoryId, string email, bool inviterAgreedToPay = false, string messageSubject = null, string messageBody = null, string authenticationToken = null)
        {
            var request = new InitiateLinkProjectsRequest()
            {
                LinkRequestRecipientsEmail = email,
                MessageSubject = messageSubject,
                MessageBody = messageBody,
                InviterAgreedToPay = inviterAgreedToPay
            };

            request = m_client.Create(request, x => new { x.LinkRequestRecipientsEmail, x.MessageSubject, x.MessageBody, x.InviterAgreedToPay }, x => new { x.Response, x.Response.ProjectLink }, repositoryId, authenticationToken);

            return request.Response.ProjectLink;
        }

        /// <summary>
        /// Starts issuing process for the specified package.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be issued.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>A list of issuing tasks created.</returns>
        public ICollection<TaskInformation> BeginIssue(string repositoryId, Guid packageId, string authenticationToken = null)
        {
            var request = m_client.Create(new IssueRequest() { PackageId = packageId, RequestType = IssueRequestType.StartIssue }, x => new { x.PackageId, RequestType = x.RequestType }, x => new { x.Response, x.Response.Tasks }, repositoryId, authenticationToken);
            return request.Response.Tasks;
        }

        /// <summary>
        /// Cancels issuing process for the specified package.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be canceled from issuing process.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>A list of issuing tasks created.</returns>
        public ICollection<TaskInformation> CancelIssue(string repositoryId, Guid packageId, string authenticationToken = null)
        {
            var request = m_client.Create(new IssueRequest() { PackageId = packageId, RequestType = IssueRequestType.CancelIssuing }, x => new { x.PackageId, RequestType = x.RequestType }, x => new { x.Response, x.Response.Tasks }, repositoryId, authenticationToken);
            return request.Response.Tasks;
        }

        /// <summary>
        /// Responds to pending issuing task.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be canceled from issuing process.</param>
        /// <param name="taskType">Type of task to respond to.</param>
        /// <param name="taskId">The ID of task to respond to.</param>
        /// <param name="success">Specifies if task is successfully finished.</param>
        /// <param name="notifyIssuer">If success is false then indicates whether the issuer will be notified about issuing fail.</param>
        /// <param name="blobUri">The URI of failed items zip file in target cloud storage.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>A list of issuing tasks.</returns>
        public ICollection<TaskInformation> RespondIssueTask(string repositoryId, Guid packageId, IssueTaskType taskType, Guid taskId, bool success, bool notifyIssuer, string blobUri = null, string authenticationToken = null)
        {
            var request = m_client.Create(new IssueRequest() { PackageId = packageId, RequestType = IssueRequestType.TaskResponse, TaskId = taskId, Success = success, NotifyIssuer = notifyIssuer, BlobUri = blobUri}, x => new { x.PackageId, x.RequestType, x.TaskId, x.Success, x.BlobUri, x.NotifyIssuer}, x => new { x.Response, x.Response.Tasks }, repositoryId, authenticationToken);
            return request.Response.Tasks;
        }

        /// <summary>
        /// Checks issuing status for the specified package.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be checked.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>Status of issue task request.</returns>
        public ICollection<TaskInformation> CheckIssuingStatus(string repositoryId, Guid packageId, string authenticationToken = null)
        {
            var request = m_client.Create(new IssueRequest() { PackageId = packageId, RequestType = IssueRequestType.CheckStatus }, x => new { x.PackageId, RequestType = x.RequestType }, x => new { x.Response, x.Response.Tasks }, repositoryId, authenticationToken);
            return request.Response.Tasks;
        }

        /// <summary>
        /// Processes files synced on client side.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package to which the external files belong.</param>
        /// <param name="packageItemIdToNewFileId">The mapping between package item and a file.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        public void ProcessExternalFiles(string repositoryId, Guid packageId, ICollection<ExternalFileMapping> packageItemIdToNewFileId, string authenticationToken = null)
        {
            m_client.Create(new ProcessExternalFilesOperation() { Package = new OutgoingPackage() { Id = packageId }, NewFileIds = packageItemIdToNewFileId.ToArray()}, x => new { x.Package.Id, NewFileIds = x.NewFileIds }, repositoryId, authenticationToken);
        }

        public void JoinExistingLink(Guid pendingInviteKey, Guid acceptedInviteKey, string authenticationToken = null)
        {
            m_client.Create(new JoinExistingLinkRequest() { PendingInviteKey = pendingInviteKey, AcceptedInviteKey = acceptedInviteKey }, authenticationToken: authenticationToken);
        }

        public void JoinSupplyChain(Guid pendingInviteKey, Guid targetProjectId, string authenticationToken = null)
        {
            m_client.Create(new JoinExistingLinkRequest() { PendingInviteKey = pendingInviteKey, TargetProjectId = targetProjectId }, authenticationToken: authenticationToken);
        }

        /// <summary>
        /// Accepts an invitation for linking projects.
        /// </summary>
        /// <param name="inviterBentleyConnectKey">The connect key issued by the inviter used to discover invitation information.</param>
        /// <param name="invitationId">The ID assigned to the invitation when inviter had initiated the linking request.</param>
        /// <param name="linkingProjectBentleyConnectKeys">The connect key issued by this user, which is for the project being represented for the invitation.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>The <see cref="ProjectLink"/> resulting from acceptance of the invitation.</returns>
        public IList<ProjectLink> AcceptLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, IList<string> linkingProjectBentleyConnectKeys, string authenticationToken = null)
        {
            var request = new LinkProjectsInvitationRespondRequest()
            {
                BentleyConnectKey = inviterBentleyConnectKey,
                InvitationId = invitationId,
                ResponseType = InvitationResponseType.Accept,
                Projects = linkingProjectBentleyConnectKeys.Select(x => new LinkProjectsInvitationRespondRequest.ProjectInfo() {BentleyConnectKey = x}).ToList()
            };

            request = m_client.Create(request, x => new { x.BentleyConnectKey, x.InvitationId, x.ResponseType, x.Projects}, x => new { x.Response, x.Response.ProjectLinks}, authenticationToken: authenticationToken);
            return request.Response.ProjectLinks;
        }

        public ProjectLink AcceptLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, string linkingProjectBentleyConnectKey, string authenticationToken = null)
        {
            var request = new LinkProjectsInvitationRespondRequest()
            {
                BentleyConnectKey = inviterBentleyConnectKey,
                InvitationId = invitationId,
                ResponseType = InvitationResponseType.Accept,
                Projects = new[] { new LinkProjectsInvitationRespondRequest.ProjectInfo() { BentleyConnectKey = linkingProjectBentleyConnectKey } }.ToList()
            };

            request = m_client.Create(request, x => new { x.BentleyConnectKey, x.InvitationId, x.ResponseType, x.Projects }, x => new { x.Response, x.Response.ProjectLinks }, authenticationToken: authenticationToken);
            return request.Response.ProjectLinks.FirstOrDefault();
        }

        /// <summary>
        /// Rejects an invitation for linking projects.
        /// </summary>
        /// <param name="inviterBentleyConnectKey">The connect key issued by the inviter used to discover invitation information.</param>
        /// <param name="invitationId">The ID assigned to the invitation when inviter had initiated the linking request.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        public void RejectLinkProjectsInvitation(string inviterBentleyConnectKey, Guid invitationId, string authenticationToken = null)
        {
            var request = new LinkProjectsInvitationRespondRequest()
            {
                BentleyConnectKey = inviterBentleyConnectKey,
                InvitationId = invitationId,
                ResponseType = InvitationResponseType.Reject
            };

            m_client.Create(request, x => new { x.BentleyConnectKey, x.InvitationId, x.ResponseType }, x => new { x.Response }, authenticationToken: authenticationToken);
        }

        public void MergeWithProjectNotificationSettings(string repositoryId, NotificationSetting notificationSetting, string authenticationToken = null)
        {
            var request = new MergeWithProjectNotificationSettingsOperationRequest()
            {
                NotificationSetting = notificationSetting
            };

            m_client.Create(request, x => new { x.NotificationSetting }, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Operation to recall a package that you've already sent to someone else.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be recalled.</param>
        /// <param name="comment">The comment for the action.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>Class <see cref="Operations.RecallResponse"/>. 
        /// Who recalled the package and when the recalling was done.
        /// </returns>
        public RecallResponse Recall(string repositoryId, Guid packageId, string comment, string authenticationToken = null)
        {
            var request = new RecallRequest() { Package = new OutgoingPackage() { Id = packageId }, Comment = comment };
            return m_client.Create(request, x => new { x.Package, x.Comment }, x => new { x.Response.Recaller, x.Response.RecallDate }, repositoryId, authenticationToken).Response;
        }

        /// <summary>
        /// Operation to reject a package.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="packageId">The ID of the package that is to be rejected.</param>
        /// <param name="comment">The comment for the action.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>Class <see cref="Operations.RejectResponse"/>. 
        /// The UTC date of when the package was rejected for this recipient.
        /// </returns>
        public RejectResponse Reject(string repositoryId, Guid packageId, string comment, string authenticationToken = null)
        {
            var request = new RejectRequest() { Package = new IncomingPackage() { Id = packageId }, Comment = comment };
            return m_client.Create(request, x => new { x.Package, x.Comment }, x => new { x.Response.RejectedDate }, repositoryId, authenticationToken).Response;
        }

        /// <summary>
        /// Rejects a request for review for a package.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="id">The ID of the package that will have its review rejected.</param>
        /// <param name="comment">The comment for the action.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        public void RejectReview(string repositoryId, Guid id, string comment, string authenticationToken = null)
        {
            var request = new RejectReviewOperation() { PackageId = id, Comment = comment };
            m_client.Create(request, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Gets the <see cref="RequestAnswerReviewOperation" /> class that provides a factory for creating operation input.
        /// </summary>
        /// <value>
        /// The request answer review operation.
        /// </value>
        public Operations.IRequestAnswerReviewOperationClass RequestAnswerReviewOperation
        {
            get
            {
                if (m_requestAnswerReviewOperationClass == null)
                {
                    m_requestAnswerReviewOperationClass = new Operations.RequestAnswerReviewOperationClass(m_client);
                }
                return m_requestAnswerReviewOperationClass;
            }
        }

        /// <summary>
        /// Responds on the service communication.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="conversationId">Conversation ID of service communication.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        public void RespondServiceCommunicator(string repositoryId, Guid conversationId, string authenticationToken = null)
        {
            var request = new RespondServiceCommunicatorRequest()
            {
                ConversationId = conversationId,
                RequestType = ServiceCommunicatorRequestType.CheckReact
            };

            m_client.Create(request, x => new { x.ConversationId, x.RequestType }, x => x, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Cancels the service communication.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="conversationId">Conversation ID of service communication.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        public void CancelServiceCommunication(string repositoryId, Guid conversationId, string authenticationToken = null)
        {
            var request = new RespondServiceCommunicatorRequest()
            {
                ConversationId = conversationId,
                RequestType = ServiceCommunicatorRequestType.Cancel
            };

            m_client.Create(request, x => new { x.ConversationId, x.RequestType }, x => x, repositoryId, authenticationToken);
        }

        /// <summary>
        /// Saves a correspondence as a draft.
        /// </summary>
        /// <param name="repositoryId">The ID of the repository that publishes this operation.</param>
        /// <param name="request">The request that holds the correspondence.</param>
        /// <param name="authenticationToken">The authentication token used for this operation.</param>
        /// <returns>>Unique identifier granted for package.</returns>
        public Guid SaveCorrespondenceDraft(string repositoryId, SaveCorrespondenceDraftRequest request, string authenticationToken = null)
        {
            return m_client.Create(request, null, x => x.Response.PackageId, repositoryId, authenticationToken).Response.PackageId;
        }

        /// <summary>
        /// Gets the <see cref="SaveCorrespondenceResponseOperation" /> class that provides a factory for creating operation input.
        /// </summary>
        /// <value>
        /// The save correspondence response operation.
        /// </value>
        public Operations.ISaveCorrespondenceResponseClass SaveCorrespondenceResponse
        {
            get
            {
                if (m_saveCorrespondenceResponseOperationClass == null)
                {
                    m_saveCorrespondenceResponseOperationClass
                        = new Operations.SaveCorrespondenceResponseClass(m_client);
                }
                return m_saveCorrespondenceResponseOperationClass;
            }
        }
    }
}
