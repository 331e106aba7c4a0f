using System;
using System.Collections.Generic;
using BTSTypes.PWAttributeTypes;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using WSGSharp;

namespace BTSTypes
{
    public partial class Operations
    {
        public class PersonInfo
        {
            private Guid? m_projectLink;

            ProjectParticipantRole? m_personRole;

            /// <summary>
            /// Unique identifier of Project Link with the person
            /// </summary>
            public Guid? ProjectLinkId
            {
                get => m_projectLink;
                set => m_projectLink = (value == Guid.Empty) ? null : value;
            }

            /// <summary>
            /// Name of the person Project Link
            /// </summary>
            public string ProjectLinkName { get; set; }

            /// <summary>
            /// Code of the person Project Link
            /// </summary>
            public string ProjectLinkCode { get; set; }

            /// <summary>
            /// Recipient organization name
            /// </summary>
            public string ProjectLinkCompanyName { get; set; }

            /// <summary>
            /// Unique identifier of Project Link invite which was used to create/update this Project Link
            /// </summary>
            public Guid? LinkInviteId { get; set; }

            /// <summary>
            /// First name of the recipient
            /// </summary>
            public string PersonName { get; set; }

            /// <summary>
            /// Last name of the recipient
            /// </summary>
            public string PersonSurname { get; set; }

            /// <summary>
            /// Unique Bentley Connect Key of Project Link Person
            /// </summary>
            public string PersonUri { get; set; }

            /// <summary>
            /// eMail of the person Project Link
            /// </summary>
            public string PersonEmail { get; set; }

            /// <summary>
            /// Role title of the person Project Link
            /// </summary>
            public string PersonRoleTitle { get; set; }

            /// <summary>
            /// Role of the person Project Link
            /// </summary>
            public ProjectParticipantRole? PersonRole
            {
                get => m_personRole;
                set => m_personRole = (value == ProjectParticipantRole.NotSet) ? null : value;
            }

            /// <summary>
            /// Flag to indicate if recipient is internal in Project
            /// </summary>
            public bool IsInternal { get; set; }

            /// <summary>
            /// Flag to hide the recipient
            /// </summary>
            public bool IsHidden { get; set; }
        }

        private class GetPossibleRecipientsResponse
        {
            public ICollection<PersonInfo> Recipients { get; set; }
        }

        private class GetPossibleRecipientsRequest : IOperationRequest
        {
            /// <summary>
            /// Identifier of the project
            /// </summary>
            [RelatedClass("GetPosibleRecipients_Proj", "Proj", Direction.Both, false)]
            public Project Project { get; set; }

            /// <summary>
            /// Filter for the recipient name
            /// </summary>
            public string Pattern { get; set; }

            /// <summary>
            /// Facility for  the availed recipients
            /// </summary>
            [RelatedClass("GetPosibleRecipients_Resp", "GetPosibleRecipientsResp", Direction.Both, false)]
            public GetPossibleRecipientsResponse Response { get; set; }

            /// <summary>
            /// Flag to idicate whether the current user should be included in the results
            /// </summary>
            public bool IncludeMyself { get; set; }

            /// <summary>
            /// Flag to idicate whether the hidden users should be included in the results
            /// </summary>
            public bool IncludeHidden { get; set; }
        }

        private class GetProjectByBcKeyOperationRequest : IOperationRequest
        {
            /// <summary>
            /// Facility for returning the project and manager info with project summary info without multiple calls to API.
            /// </summary>
            [RelatedClass("GetProjectByBcKey_Resp", "GetProjectByBcKeyResp", Direction.Both, false)]
            public GetProjectByBcKeyOperationResponse Response { get; set; }

            /// <summary>
            /// Input for the Project key
            /// </summary>
            public Guid Key { get; set; }
        }

        private class GetProjectByBcKeyOperationResponse
        {
            /// <summary>
            /// Project associated with the key
            /// </summary>
            [RelatedClass("GetProjectByBcKeyResp_Proj", "Proj", Direction.Both, false)]
            public Project Project { get; set; }

            /// <summary>
            /// Manager email for the project
            /// </summary>
            public string ManagerEmail { get; set; }
        }

        public class GetProjectByBcKeyOut
        {
            internal GetProjectByBcKeyOut(Project project, string managerEmail)
            {
                Project = project;
                ManagerEmail = managerEmail;
            }

            /// <summary>
            /// Project associated with the key
            /// </summary>
            public Project Project { get; }

            /// <summary>
            /// Manager email for the project
            /// </summary>
            public string ManagerEmail { get; }
        }

        /// <summary>
        /// Gets link/invite details by invite key
        /// </summary>
        public class GetProjectLinkInviteData_ProjectLinkData
        {
            /// <summary>
            /// WSG key of Link Invite
            /// </summary>
            public string InviteId { get; set; }

            /// <summary>
            /// Key that identifies the inviter project
            /// </summary>
            public string InviterBentleyConnectKey { get; set; }

            /// <summary>
            /// Key that identifies the linked project (partner project)
            /// Only has value if the invite has been accepted
            /// </summary>
            public string LinkedBentleyConnectKey { get; set; }

            /// <summary>
            /// Bentley ProjectWise Connect Services ID of the inviter's project
            /// </summary>
            public string InviterUltimateSiteId { get; set; }

            /// <summary>
            /// Bentley ProjectWise Connect Services ID of the invited (partner) project
            /// Only has value if the invite has been accepted
            /// </summary>
            public string LinkedUltimateSiteId { get; set; }

            /// <summary>
            /// Project reference ID of the inviter's project
            /// </summary>
            public string InviterUltimateSiteRefId { get; set; }

            /// <summary>
            /// Project reference ID of the invited (partner) project
            /// Only has value if the invite has been accepted
            /// </summary>
            public string LinkedUltimateSiteRefId { get; set; }

            /// <summary>
            /// Name of the inviter project
            /// </summary>
            public string ProjectName { get; set; }

            /// <summary>
            /// Name of the inviter organization
            /// </summary>
            public string OrganizationName { get; set; }

            /// <summary>
            /// The email address the invite was sent to
            /// </summary>
            public string RecipientsEmail { get; set; }

            /// <summary>
            /// E-mail of the inviter that sent the Project Link
            /// </summary>
            public string SenderEmail { get; set; }

            /// <summary>
            /// First name of the inviter that sent the Project Link
            /// </summary>
            public string SenderFirstName { get; set; }

            /// <summary>
            /// Last name of the inviter that sent the Project Link
            /// </summary>
            public string SenderLastName { get; set; }

            /// <summary>
            /// First name of the person who accepted the Project Link
            /// Only has value when the invite is accepted
            /// </summary>
            public string AcceptedByFirstName { get; set; }

            /// <summary>
            /// Last name of the person who accepted the Project Link
            /// Only has value when the invite is accepted
            /// </summary>
            public string AcceptedByLastName { get; set; }

            /// <summary>
            /// E-mail
            /// Only has value when the invite is accepted
            /// </summary>
            public string AcceptedByEmail { get; set; }

            /// <summary>
            /// Organization name of the person who accepted the Project Link
            /// Only has value when the invite is accepted
            /// </summary>
            public string AcceptedByOrganizationName { get; set; }

            /// <summary>
            /// The ID of the Link between inmviter/inviee. This property is set on the inviter only when the invite is accepted
            /// This property is null on the inviter before Link is accepted
            /// This property is null on the inviee even after Link is accepted
            /// </summary>
            public string JoinedToInviteId { get; set; }

            /// <summary>
            /// The status of the invite
            /// </summary>
            public ProjectLinkStatus Status { get; set; }

            /// <summary>
            /// Flag to idicate whether the invitee project has upcoming packages
            /// </summary>
            public bool HasUpcomingPackages { get; set; }
        }

        private class GetProjectLinkInviteDataResponse
        {
            public GetProjectLinkInviteData_ProjectLinkData LinkInviteData { get; set; }
        }

        private class GetProjectLinkInviteDataRequest : IOperationRequest
        {
            public string InviteKey { get; set; }

            [RelatedClass("GetProjLinkInviteData_Resp", "GetProjLinkInviteDataResp", Direction.Both, false)]
            public GetProjectLinkInviteDataResponse Response { get; set; }
        }

        public class PwDocsResponseStatus
        {
            /// <summary>
            /// The PW Docs Answer Request FileId (WSG File)
            /// </summary>
            public Guid PwDocId;

            /// <summary>
            /// The Revision
            /// </summary>
            public int Revision;

            /// <summary>
            /// BC APIs RespondentName associated with this Revision
            /// </summary>
            public string RespName;
        }

        public class GetPwDocsResponseStatusResponse
        {
            /// <summary>
            /// The TimeStamp of this Query if tracking changes
            /// </summary>
            public DateTime TimeStamp { get; set; }

            /// <summary>
            /// The value of "didNotAnswer" returned by BC APIs
            /// </summary>
            public bool DidNotAnswer { get; set; }

            /// <summary>
            /// List of DocResponseStatus for Answers from Respondents
            /// </summary>
            public ICollection<PwDocsResponseStatus> DocsResponseStatuses { get; set; }
        }

        private class GetPwDocsResponseStatusRequest : IOperationRequest
        {
            /// <summary>
            /// The project Key
            /// </summary>
            [RelatedClass("GetPWDocsResponseStatus_Proj", "Proj", Direction.Both, false)]
            public Project Project { get; set; }

            /// <summary>
            /// Not used now. Reserved for feature implementation
            /// </summary>
            public bool Forced { get; set; }

            /// <summary>
            /// Used to specify the TimeStamp for Track Changes
            /// </summary>
            public DateTime? FromTimeStamp { get; set; }

            /// <summary>
            /// The Response to this Query
            /// </summary>
            [RelatedClass("GetPWDocsResponseStatus_Resp", "GetPWDocsResponseStatusResp", Direction.Both, false)]
            public GetPwDocsResponseStatusResponse Response { get; set; }
        }

        private class GetPWProjectAttributesRequest : IOperationRequest
        {
            /// <summary>
            /// List of ProjectWise attributes in a project
            /// </summary>
            [RelatedClass("GetPWProjectAttributes_Resp", "GetPWProjectAttributesResp", Direction.Both, false)]
            public GetPWProjectAttributesResponse Response { get; set; }
            
            /// <summary>
            /// The Gud Project Id
            /// </summary>
            public Guid ProjectId { set;  get; }
        }

        
        public class GetPWProjectAttributesResponse
        {
            /// <summary>
            /// List of attributes in a project
            /// </summary>
            public ICollection<PWAttribute> Attributes { get; set; }
        }
        
        public class TransmittalInfo
        {
            /// <summary>
            /// Uri of the transmittal that was answered
            /// </summary>
            public string PrUri;

            /// <summary>
            /// Transmittal ID
            /// </summary>
            public Guid Id;

            /// <summary>
            /// Name/Title of transmittal. Can be used in responses "in Reference to: ..."
            /// </summary>
            public string Name;

            /// <summary>
            /// Transmittal Number
            /// </summary>
            public string Code;

            /// <summary>
            /// Purpose of Transmittal [And for what reason it was issued]
            /// </summary>
            public string PurposeName;

            /// <summary>
            /// Date that this transmittal was issued
            /// </summary>
            public DateTime? IssueDate;

            /// <summary>
            /// True if Transmittal is Submittal Type
            /// </summary>
            public bool IsSubmittal;

            /// <summary>
            /// True if Tranmittal is RFI Type
            /// </summary>
            public bool IsRFI;

            public bool IsAttachment;

            /// <summary>
            /// Incoming or Outgoing Package Type
            /// </summary>
            public PackageType Type;

            /// <summary>
            /// The Package Direction
            /// </summary>
            public PackageDirection Direction;
        } // class TransmittalInfo

        public class AttachmentInfo
        {
            /// <summary>
            /// Name of the attachment item (file name)
            /// </summary>
            public string Name;

            /// <summary>
            /// ExternalId of the File Item (pw_wsg:Uri)
            /// </summary>
            public string ExternalId;
        }

        public class ResponseInfo
        {
            /// <summary>
            /// The Internal Package Item ID associated with PackageItemResponse
            /// </summary>
            public Guid Id;

            /// <summary>
            /// The Package Response ID for links to the actual transmittal
            /// </summary>
            public Guid TrId;

            /// <summary>
            /// The Package Item ID for links to the package item object
            /// </summary>
            public Guid ItemId;

            /// <summary>
            /// The name or identifier of the PackageRecipient
            /// </summary>
            public string Recipient;

            /// <summary>
            /// Any additional Comments for the Package Responses
            /// </summary>
            public string Comment;

            /// <summary>
            /// ISO Formatted DateTime of the commit. If null, not committed
            /// </summary>
            public DateTime? ReceiveDate;

            /// <summary>
            /// Name of the Issuer's RFI Answer Type (ie. "Good", "Question", "Concern", "Bent", "Comment", "Bent", "Other"
            /// </summary>
            public string Name;

            /// <summary>
            /// Transmittal Type that is related to this PackageItemResponse
            /// </summary>
            public ResponseType? Type;

            /// <summary>
            /// Answer Reaction to the Package Item
            /// </summary>
            public PackageQuestionAnswerReactionType? Reaction;

            /// <summary>
            /// The files that are associated with a Response to a Package Item
            /// </summary>
            public ICollection<AttachmentInfo> Attachments;

            /// <summary>
            /// Used together with Attachments. If True, the Declared Attachments are not necessary to satisfy the Response
            /// </summary>
            public bool Optional;
        }

        public class GetRelatedItemsInfoResponse
        {
            /// <summary>
            /// The related Task Id (Submittal, Bulletin, etc)
            /// </summary>
            public Guid? TaskId { get; set; }

            /// <summary>
            /// The Transmittals where this Items is enclosed
            /// </summary>
            public ICollection<TransmittalInfo> Transmittals { get; set; }

            /// <summary>
            /// All the responses of each (recipient) user to this item
            /// </summary>
            public ICollection<ResponseInfo> Responses { get; set; }
        }

        private class GetRelatedItemsInfoRequest : IOperationRequest
        {
            /// <summary>
            /// The task Id of the item being related. This is used to distingush if external agencies
            /// are distinct (like Specifications or Drawings from a Long-Term Registry, or localized
            /// Transmittals, etc.)
            /// </summary>
            public Guid? TaskId { get; set; }

            /// <summary>
            /// Item WSG ExternalId
            /// </summary>
            public string ExternalId { get; set; }

            /// <summary>
            /// The Source of the External Id
            /// </summary>
            public FileSourceType Type { get; set; }

            /// <summary>
            /// When [Type is FileSourceType.ProjectRoot], then use path as AltExternalId(!)
            /// </summary>
            public string AltExternalId { get; set; }

            /// <summary>
            /// Revision (version) number of instance
            /// </summary>
            public int? Revision { get; set; }

            /// <summary>
            /// Returning response object
            /// </summary>
            [RelatedClass("GetRelatedItemsInfo_Resp", "GetRelatedItemsInfoResp", Direction.Both, false)]
            public GetRelatedItemsInfoResponse Response { get; set; }
        }
    }

    public partial class Operations : IOperations
    {
        /// <summary>
        /// This class represents the operation's request and response classes<br/>
        /// The request class <b>must</b> contain at least a response class instance marked as an <see cref="RelatedClassAttribute"/> with a <see cref="Direction"/> of <see cref="Direction.In"/> <i>or</i> <see cref="Direction.Both"/><br/>
        /// it <b>can</b> contain up to one instance of a related class for each related class marked as <see cref="Direction.Out"/> or <see cref="Direction.Both"/> of the response class
        /// </summary>
        public sealed class GetRelatedVersionedDocumentsRequest : IOperationRequest
        {
            public string ContainerId { get; set; }
            public string ItemId { get; set; }

            [RelatedClass("GetPdfXfdfVersionedItems_Resp", "GetPdfXfdfVersionedItemsResp", Direction.Both, false)]
            public GetRelatedVersionedDocumentsResponse Response { get; set; }
        }

        /// <summary>
        /// This class represents the operation's request and response classes<br/>
        /// The request class <b>must</b> contain at least a response class instance marked as an <see cref="RelatedClassAttribute"/> with a <see cref="Direction"/> of <see cref="Direction.In"/> <i>or</i> <see cref="Direction.Both"/><br/>
        /// it <b>can</b> contain up to one instance of a related class for each related class marked as <see cref="Direction.Out"/> or <see cref="Direction.Both"/> of the response class
        /// </summary>
        public sealed class GetRelatedVersionedDocumentsResponse
        {
            public GetRelatedVersionedDocumentsResponse()
            {
                RelatedVersionedDocuments = new List<RelatedVersionedDocument>();
            }

            public IReadOnlyCollection<RelatedVersionedDocument> RelatedVersionedDocuments { get; set; }

            public class RelatedVersionedDocument
            {
                public string ContainerId { get; set; }

                [JsonProperty("instanceId")]
                public string ItemId { get; set; }

                [JsonProperty("properties")]
                public PdfDocumentProperties Properties { get; set; }
            }

            public class PdfDocumentProperties
            {
                public string FileName { get; set; }
                public long FileSize { get; set; }
                public string Version { get; set; }
            }
        }


        private class GetRfiAnswerFileResponse
        {
            [RelatedClass("GetRfiAnswerFileResp_File", "File", Direction.Both, false)]
            public File File { get; set; }
        }

        private class GetRfiAnswerFileRequest : IOperationRequest
        {
            public Guid FileId { get; set; }

            [RelatedClass("GetRfiAnswerFile_Resp", "GetRfiAnswerFileResp", Direction.Both, false)]
            public GetRfiAnswerFileResponse Response { get; set; }
        }

        private class GetRfiQuestionFileResponse
        {
            [RelatedClass("GetRfiQuestionFileResp_File", "File", Direction.Both, false)]
            public File File { get; set; }
        }

        private class GetRfiQuestionFileRequest : IOperationRequest
        {
            public Guid FileId { get; set; }

            [RelatedClass("GetRfiQuestionFile_Resp", "GetRfiQuestionFileResp", Direction.Both, false)]
            public GetRfiQuestionFileResponse Response { get; set; }
        }

        private class GetServerlUrlByProjectRequest : IOperationRequest
        {
            public string RepositoryId { get; set; }

            [
                RelatedClass(
                    "GetServerUrlByProject_Resp",
                    "GetServerUrlByProjectResp",
                    Direction.Both,
                    false
                )
            ]
            public GetServerlUrlByProjectResponse Response { get; set; }
        }

        private class GetServerlUrlByProjectResponse
        {
            public string ServiceHostUrl { get; set; }
        }

        /// <summary>
        /// This class represents the operation's request and response classes<br/>
        /// The request class <b>must</b> contain at least a response class instance marked as an <see cref="RelatedClassAttribute"/> with a <see cref="Direction"/> of <see cref="Direction.In"/> <i>or</i> <see cref="Direction.Both"/><br/>
        /// it <b>can</b> contain up to one instance of a related class for each related class marked as <see cref="Direction.Out"/> or <see cref="Direction.Both"/> of the response class
        /// </summary>
        internal class GetSettingsBlobUriRequest : IOperationRequest
        {
            /// <summary>
            /// Enterprise Class Name
            /// </summary>
            internal const string EcClassName = "GetExternalSystemSettingsBlob";

            public string ExternalObjectIdentifier { get; set; }

            public string SettingName { get; set; }

            [RelatedClass("GetExternalSystemSettingsBlob_Resp", "GetExternalSystemSettingsBlobResp", Direction.Both, false)]
            public GetSettingsBlobUriResponse Response { get; set; }
        }

        /// <summary>
        /// This class represents the operation's request and response classes<br/>
        /// The request class <b>must</b> contain at least a response class instance marked as an <see cref="RelatedClassAttribute"/> with a <see cref="Direction"/> of <see cref="Direction.In"/> <i>or</i> <see cref="Direction.Both"/><br/>
        /// it <b>can</b> contain up to one instance of a related class for each related class marked as <see cref="Direction.Out"/> or <see cref="Direction.Both"/> of the response class
        /// </summary>
        internal class GetSettingsBlobUriResponse
        {
            /// <summary>
            /// Enterprise class name
            /// </summary>
            internal const string EcClassName = "GetExternalSystemSettingsBlobResp";

            public string BlobUri { get; set; }
        }

        public class PendingInviteNotification
        {
            /// <summary>
            /// Key for connecting this invite through Bct APIs
            /// </summary>
            public string InviteId { get; set; }

            /// <summary>
            /// Key for recording Notification receipt though Bct APIs
            /// </summary>
            public string NotificationId { get; set; }

            /// <summary>
            /// Sender email of invite
            /// </summary>
            public string FromEmail { get; set; }

            /// <summary>
            /// Recipient email of Invite
            /// </summary>
            public string ToEmail { get; set; }

            /// <summary>
            /// Any Subject defined
            /// </summary>
            public string MessageSubject { get; set; }

            /// <summary>
            /// Any generalized body for the Invite
            /// </summary>
            public string MessageBody { get; set; }

            /// <summary>
            /// The Invite object with full BCT API Response attributes.
            /// </summary>
            public GetProjectLinkInviteData_ProjectLinkData Invite { get; set; }
        }

        private class GetSinglePendingInviteNotificationResponse
        {
            public PendingInviteNotification PendingInviteNotification { get; set; }
        }

        private class GetSinglePendingInviteNotificationRequest : IOperationRequest
        {
            /// <summary>
            /// The PendingInviteNotification object related to this
            /// </summary>
            [
                RelatedClass("GetSinglePendingInviteNotification_Resp", "GetSinglePendingInviteNotificationResp", Direction.Both, false)
            ]
            public GetSinglePendingInviteNotificationResponse Response { get; set; }
        }

        private class ImportPackageContentsResponse
        {
            public ICollection<PackageItemInfo> Items { get; set; }
        }

        public class PackageItemInfo
        {
            public Guid Id { get; set; }

            public string Name { get; set; }

            [RelatedClass("ImportPackageContentsResp_PackageItemInfo_File", "File", Direction.Both, false)]
            public File File { get; set; }

            public ICollection<ItemAttribute> ItemAttributes { get; set; }
        }

        public class ItemAttribute
        {
            public Guid Id { get; set; }

            public string Value { get; set; }
        }

        private class ImportPackageContentsRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }

            public bool IsIncoming { get; set; }

            public string TargetPath { get; set; }

            public FileSourceType TargetType { get; set; }

            public string TargetLocationURI { get; set; }

            [RelatedClass("ImportPackageContents_Resp", "ImportPackageContentsResp", Direction.Both, false)]
            public ImportPackageContentsResponse Response { get; set; }
        }

        private class ImportPackageResponsesResponse
        {
            public ICollection<ItemResponse> Responses { get; set; }
        }

        public class ItemResponse
        {
            public Guid Id { get; set; }
            public string Comment { get; set; }

            [
                RelatedClass(
                    "ImportPackageResponsesResp_ItemResponse_ResponseType",
                    "ImportPackageResponsesResp_ItemResponseType",
                    Direction.Both,
                    false
                )
            ]
            public ItemResponseType ResponseType { get; set; }

            [RelatedClass("ImportPackageResponsesResp_ItemResponse_File", "File", Direction.Both, false)]
            public ICollection< File> Files { get; set; }

            public DateTime? CommitedDate { get; set; }
            public Guid PackageItemId { get; set; }
            public Guid PackageRecipientId { get; set; }
        }

        public class ItemResponseType
        {
            public Guid Id { get; set; }
            public ResponseType Type { get; set; }
            public string Name { get; set; }
        }

        private class ImportPackageResponsesRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }

            public bool IsIncoming { get; set; }

            public string TargetPath { get; set; }

            public FileSourceType TargetType { get; set; }

            public string TargetLocationURI { get; set; }

            [RelatedClass("ImportPackageResponses_Resp", "ImportPackageResponsesResp", Direction.Both, false)]
            public ImportPackageResponsesResponse Response { get; set; }
        }

        private class InitiateLinkProjectsResponse
        {
            [RelatedClass("InitiateLinkProjectsResp_ProjLnkProjOInv", "ProjLnkProjOInv", Direction.Both, false)]
            public ProjectLinkOrInvite ProjectLink { get; set; }

            public string TransactionId { get; set; }
        }

        private class InitiateLinkProjectsRequest : IOperationRequest
        {
            /// <summary>
            /// The email of the user to send the invitation to
            /// </summary>
            public string LinkRequestRecipientsEmail { get; set; }

            /// <summary>
            /// A title for the project link request
            /// </summary>
            public string MessageSubject { get; set; }

            /// <summary>
            /// A message sent along with the project link request
            /// </summary>
            public string MessageBody { get; set; }

            /// <summary>
            /// Signifies to the service that the Invite sender or inviter has agreed to pay(purchase) the package delivery
            /// </summary>
            public bool InviterAgreedToPay { get; set; }

            [
                RelatedClass("InitiateLinkProjects_Resp", "InitiateLinkProjectsResp", Direction.Both, false)
            ]
            public InitiateLinkProjectsResponse Response { get; set; }
        }

        private class ProcessExternalFilesOperation : IOperationRequest
        {
            [RelatedClass("ProcessExternalFiles_OP", "OP", Direction.Both, false)]
            public OutgoingPackage Package { get; set; }

            public ICollection<ExternalFileMapping> NewFileIds { get; set; }
        }

        /// <summary>
        /// Defines requisites to replace the existing PackageItemFile
        /// </summary>
        public class ExternalFileMapping
        {
            public ExternalFileMapping()
            {
                ReferenceOf = new List<GuidBox>();
            }

            public Guid PackageItemId { get; set; }
            public Guid FileId { get; set; }
            public ICollection<GuidBox> ReferenceOf { get; set; }

            public void AddReferenceOf(Guid id)
            {
                ReferenceOf.Add(new GuidBox { Id = id });
            }
        }

        /// <summary>
        /// Class representing concrete 'task information block data'.
        /// </summary>
        public class TaskInformation
        {
            /// <summary>
            /// Gets or sets the type of the issuing task.
            /// The value equals to the concrete 'Task' type discriminator.
            /// </summary>
            public IssueTaskType TaskType { get; set; }

            /// <summary>
            /// Gets or sets the identifier of the corresponding task.
            /// </summary>
            public Guid TaskId { get; set; }

            /// <summary>
            /// Gets or sets the state of the corresponding task.
            /// </summary>
            public IssueTaskState State { get; set; }

            /// <summary>
            /// Gets or sets the context of the error propagated with the issue.
            /// The value should not be evaluated unless <see cref="State"/> is set to <see cref="IssueTaskState.Failed"/>.
            /// </summary>
            public IssueErrorContext ErrorContext { get; set; }

            /// <summary>
            /// Gets or sets the collection of concrete 'issue receipt' data.
            /// May contain items related to different external ProjectWise instances.
            /// </summary>
            public ICollection<IssueReceiptEntity> IssueReceiptEntities { get; set; }
        }

        /// <summary>
        /// Class representing a concrete 'issue receipt data'.
        /// </summary>
        public class IssueReceiptEntity
        {
            /// <summary>
            /// Gets or sets the group of the corresponding package recipients.
            /// </summary>
            public ICollection<Recipient> Recipients { get; set; }

            /// <summary>
            /// Gets or sets the definite link project identifier.
            /// </summary>
            public Guid ProjectLinkId { get; set; }

            /// <summary>
            /// Define issue result by determining success of receipt
            /// </summary>
            public IssueReceiptState State { get; set; }

            /// <summary>
            /// Determining error if receipt is failed
            /// </summary>
            public IssueErrorContext ErrorContext { get; set; }
        }

        /// <summary>
        /// Class representing a concrete recipient data.
        /// </summary>
        public class Recipient
        {
            /// <summary>
            /// Gets or sets errors context.
            /// The value should not be evaluated unless <see cref="Valid"/> is set to <c>False</c>.
            /// </summary>
            public string RecipientEmail { get; set; }

            /// <summary>
            /// Gets or sets the validation result.
            /// <c>True</c>, if so; otherwise, <c>False</c>.
            /// </summary>
            public bool Valid { get; set; }

            /// <summary>
            /// Gets or sets issue error message.
            /// The value should not be evaluated unless <see cref="Valid"/> is set to <c>False</c>.
            /// </summary>
            public string ErrorMessage { get; set; }
        }

        /// <summary>
        /// Class representing a concrete package issue errors context data.
        /// </summary>
        public class IssueErrorContext
        {
            /// <summary>
            /// Gets or sets the type of the error.
            /// The value equals to the concrete <see cref="IssueErrorContext"/> type discriminator.
            /// </summary>
            public IssueErrorType ErrorType { get; set; }

            /// <summary>
            /// Gets or sets the error message description.
            /// </summary>
            public string ErrorMessage { get; set; }

            /// <summary>
            /// Gets or sets the error identifier used by application logging.
            /// </summary>
            public string LogErrorId { get; set; }

            /// <summary>
            /// Gets or sets the collection of error entities.
            /// </summary>
            public ICollection<IssueErrorEntity> Entities { get; set; }
        }

        /// <summary>
        /// Class representing a concrete package issue error data.
        /// </summary>
        public class IssueErrorEntity
        {
            /// <summary>
            /// Gets or sets the name of the entity.
            /// </summary>
            public string Name { get; set; }

            /// <summary>
            /// Gets or sets the value of the entity.
            /// </summary>
            public string Value { get; set; }
        }

        private partial class IssueRequest : IOperationRequest
        {
            /// <summary>
            /// Gets the package identifier for testing.
            /// </summary>
            public Guid PackageId { get; set; }

            /// <summary>
            /// Gets the type of the issue request.
            /// </summary>
            public IssueRequestType RequestType { get; set; }

            /// <summary>
            /// Gets the corresponding task identifier.
            /// </summary>
            public Guid TaskId { get; set; }

            /// <summary>
            /// The result of job. True if sucess, not True if fail
            /// </summary>
            public bool Success { get; set; }

            /// <summary>
            /// Used to determine if the SendMessageToIssuer after fail
            /// </summary>
            public bool? NotifyIssuer { get; set; }
            public string BlobUri { get; set; }
        }
    }
}
