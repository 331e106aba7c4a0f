/*
 * Declares the request and response shapes that operations inside the partial Operations class
 * exchange with the server, plus two small wrappers that send a request through a Client.
 * Attributes tie each type to the names it travels under: LegacyName on classes and RelatedClass
 * on related members. Each wrapper builds or takes a request and hands it to Client.Create for the
 * blocking path, or to AsyncOperationExecuteAsync with a lambda listing the request's fields for
 * the async path. The draft-save requests fill their collections in their default constructors,
 * and their convenience constructors chain to those before filling in a package or schedule
 * object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        partial class IssueRequest : IOperationRequest
        {
            /// <summary>
            /// The Issue response is attached to the request as a related object marked
            /// Direction.ReadOnly, the same marking the other Response members use when they pass a
            /// direction.
            /// </summary>
            [RelatedClass("Issue_Resp", "IssueResp", Direction.ReadOnly)]
            public IssueResponse Response { get; set; }
        }
        /// <summary>
        /// Holds only the task list returned by the Issue operation.
        /// </summary>
        [WSGSharp.LegacyName("Issue_OpResp")]
        class IssueResponse
        {
            public IssueResponse()
            {
                // Tasks is created empty here, so a new response can be enumerated or added to
                // without a null check.
                Tasks = new List<TaskInformation>();
            }

            /// <summary>
            /// Tasks is a public field rather than a property, unlike every other member in this
            /// file.
            /// </summary>
            public System.Collections.Generic.ICollection<TaskInformation> Tasks;
        }


        #region LinkProjectsInvitationRespond
        /// <summary>
        /// PendingInviteKey always carries a value, while AcceptedInviteKey and TargetProjectId are
        /// nullable and may be left unset.
        /// </summary>
        [LegacyName("LinkInvitRespond_OpReq")]
        class JoinExistingLinkRequest : IOperationRequest
        {
            public Guid PendingInviteKey { get; set; }
            public Guid? AcceptedInviteKey { get; set; }
            public Guid? TargetProjectId { get; set; }
        }


        /// <summary>
        /// Replies to a link invitation identified by InvitationId, with ResponseType saying how,
        /// and may carry one ProjectInfo per project involved.
        /// </summary>
        [LegacyName("LinkProjectsInvitationRespond_OpReq")]
        class LinkProjectsInvitationRespondRequest : IOperationRequest
        {
            public LinkProjectsInvitationRespondRequest()
            {
                // Projects starts as an empty list, so callers can Add entries without first
                // assigning it.
                Projects = new List<ProjectInfo>();
            }
            public string BentleyConnectKey { get; set; }
            public Guid InvitationId { get; set; }
            public InvitationResponseType ResponseType { get; set; }
            public IList<ProjectInfo> Projects { get; set; }

            /// <summary>
            /// This RelatedClass has no Direction argument, unlike the Response members of the
            /// Issue, Recall and Reject requests.
            /// </summary>
            [RelatedClass("LinkProjectsInvitationRespond_Resp", "LinkProjectsInvitationRespondResp")]
            public LinkProjectsInvitationRespondResponse Response { get; set; }

            #region Classes

            /// <summary>
            /// Identifies one project only by its BentleyConnectKey string.
            /// </summary>
            public class ProjectInfo
            {
                public string BentleyConnectKey { get; set; }
            }

            #endregion Classes
        }

        [LegacyName("LinkProjectsInvitationRespond_OpResp")]
        class LinkProjectsInvitationRespondResponse
        {
            /// <summary>
            /// ProjectLinks is not initialised, so it stays null until it is assigned.
            /// </summary>
            [RelatedClass("LinkProjectsInvitationRespondResp_ProjLnkProj", "ProjLnkProj")]
            public IList<BTSTypes.ProjectLink> ProjectLinks { get; set; }
        }
        #endregion LinkProjectsInvitationRespond

        #region MergeWithProjectNotificationSettings

        /// <summary>
        /// Carries the mail fields of one notification, its NotificationType, and the project it
        /// belongs to.
        /// </summary>
        public class NotificationSetting
        {
            public string Body { get; set; }
            public string Footer { get; set; }
            public string SenderMail { get; set; }
            public string SenderName { get; set; }
            public string Subject { get; set; }
            public NotificationType Type { get; set; }
            public Guid ProjectId { get; set; }
        }

        /// <summary>
        /// Carries a single NotificationSetting and has no Response member, so nothing is read back
        /// through this type.
        /// </summary>
        [LegacyName("MergeWithProjectNotificationSettings_OpReq")]
        class MergeWithProjectNotificationSettingsOperationRequest : IOperationRequest
        {
            public NotificationSetting NotificationSetting { get; set; }
        }

        #endregion MergeWithProjectNotificationSettings

        #region Recall

        /// <summary>
        /// The package goes out as a WriteOnly relation and the result comes back through the
        /// ReadOnly Response, so one request object carries data in both directions.
        /// </summary>
        [LegacyName("Recall_OpReq")]

        class RecallRequest : IOperationRequest
        {
            [RelatedClass("OP_Recall", "OP", Direction.WriteOnly)]
            public OutgoingPackage Package { get; set; }

            public string Comment { get; set; }

            [RelatedClass("Recall_Resp", "RecallResponse", Direction.ReadOnly)]
            public RecallResponse Response { get; set; }

        }
        /// <summary>
        /// RecallDate is nullable, so an unset date stays null rather than DateTime.MinValue.
        /// </summary>
        [LegacyName("Recall_OpResp")]
        public class RecallResponse
        {
            public string Recaller { get; set; }
            public DateTime? RecallDate { get; set; }
        }

        #endregion Recall

        #region Reject

        /// <summary>
        /// RejectedDate is a plain DateTime, so an unset value reads as DateTime.MinValue, not
        /// null.
        /// </summary>
        public class RejectResponse
        {
            public DateTime RejectedDate { get; set; }
        }

        [LegacyName("Reject_OpReq")]
        class RejectRequest : IOperationRequest
        {
            /// <summary>
            /// Unlike Recall, which takes an OutgoingPackage, Reject takes an IncomingPackage as
            /// its WriteOnly relation.
            /// </summary>
            [RelatedClass("IP_RejectIP", "IP", Direction.WriteOnly)]
            public IncomingPackage Package { get; set; }

            public String Comment { get; set; }

            [RelatedClass("RejectIP_Resp", "RejectIPResp", Direction.ReadOnly)]
            public RejectResponse Response { get; set; }
        }

        #endregion Reject

        #region RejectReviewManager

        /// <summary>
        /// Names the package only by its Guid, with no related package object and no response type.
        /// </summary>
        [LegacyName("RejectReview_OpReq")]

        class RejectReviewOperation : IOperationRequest
        {
            public Guid PackageId { get; set; }
            public string Comment { get; set; }
        }
        #endregion RejectReviewManager

        #region RequestAnswerReview

        /// <summary>
        /// Asks for a review of one answer by one project participant, both given as Guids, with an
        /// optional free-text comment.
        /// </summary>
        [LegacyName("RequestAnswerReview_OpReq")]
        class RequestAnswerReviewRequest : IOperationRequest
        {
            public Guid AnswerId { get; set; }
            public Guid ProjectParticipantId { get; set; }
            public string Comment { get; set; }
        }

        /// <summary>
        /// Wraps the Client passed to its internal constructor, so only code in the same assembly
        /// can create it; Execute and ExecuteAsync build the same request from their arguments.
        /// </summary>
        public sealed class RequestAnswerReviewOperationClass : IRequestAnswerReviewOperationClass
        {
            /// <summary>
            /// Set once in the constructor and shared by both Execute methods.
            /// </summary>
            readonly Client m_client;

            internal RequestAnswerReviewOperationClass(Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid answerId, Guid projectParticipantId, string comment, string authenticationToken = null)
            {
                var request = new RequestAnswerReviewRequest
                {
                    AnswerId = answerId,
                    ProjectParticipantId = projectParticipantId,
                    Comment = comment
                };

                // The blocking path sends the whole request object through Create.
                m_client.Create(request, repositoryId, authenticationToken, true);
            }

            public async Task ExecuteAsync(string repositoryId, Guid answerId, Guid projectParticipantId, string comment, string authenticationToken = null, CancellationToken cancellationToken = default(CancellationToken))
            {
                var request = new RequestAnswerReviewRequest
                {
                    AnswerId = answerId,
                    ProjectParticipantId = projectParticipantId,
                    Comment = comment
                };

                // The lambda lists AnswerId, ProjectParticipantId and Comment, which are all three
                // properties of the request. ConfigureAwait(false) lets the continuation run
                // without returning to the caller's synchronization context.
                await m_client.AsyncOperationExecuteAsync(repositoryId, request, x => new { x.AnswerId, x.ProjectParticipantId, x.Comment }, authenticationToken, null, cancellationToken).ConfigureAwait(false);
            }
        }


        #endregion RequestAnswerReview

        #region RespondServiceCommunicator

        /// <summary>
        /// Internal, like its response type, so it is not visible outside the assembly.
        /// </summary>
        [LegacyName("RespondServiceCommunicator_OpReq")]
        internal class RespondServiceCommunicatorRequest : IOperationRequest
        {
            public System.Guid ConversationId { get; set; }
            public ServiceCommunicatorRequestType RequestType { get; set; }
        }
        [LegacyName("RespondServiceCommunicator_OpResp")]
        internal class RespondServiceCommunicatorResponse
        {
            /// <summary>
            /// Reports the conversation's state after the respond request.
            /// </summary>
            public ConversationState State { get; set; }
        }

        #endregion RespondServiceCommunicator

        #region SaveCorrespondenceDraft

        /// <summary>
        /// Saves a correspondence draft. The default constructor makes every collection an empty
        /// list and Scheduler an empty SchedulingSettings. The long constructor runs it first
        /// through this() and then sets Id, Name, Comment and ClassificationLabel.
        /// </summary>
        [LegacyName("SaveCorrDraft_OpReq")]
        public sealed class SaveCorrespondenceDraftRequest : IOperationRequest
        {
            public SaveCorrespondenceDraftRequest()
            {
                // Inside this class, DraftTemplatableProperty means the nested type below, keyed
                // by a template Guid, not the Operations-level type keyed by a sequence number.
                TemplatableProperties = new List<DraftTemplatableProperty>();
                Scheduler = new SchedulingSettings();
                Recipients = new List<Recipient>();
                RecipientsToDelete = new List<System.Guid>();
                Attachments = new List<AttachmentToAdd>();
                AttachmentsToDelete = new List<System.Guid>();
            }
            public SaveCorrespondenceDraftRequest(Guid packageId, string name, string comment = null,
                string classificationLabel = null, DateTime? issueDueDate = null, int? issueReminderDaysBefore = null,
                ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null,
                int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null,
                ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null,
                int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null)
                :this()
            {
                Id = packageId;
                Name = name;
                Comment = comment;
                ClassificationLabel = classificationLabel;
                // Replaces the empty Scheduler created by this(). Some parameter names differ from
                // the property names: for example, responseDueType fills ResponseDueActiveType and
                // issueReminderDaysBefore fills IssueDueReminderDaysCount. For example, new
                // SaveCorrespondenceDraftRequest(id, "A", responseDueType: t,
                // responseDaysAfterIssue: 5) yields Scheduler.ResponseDueActiveType = t and
                // ResponseDueDaysAfterIssue = 5, and every other schedule member is null.
                Scheduler = new SchedulingSettings
                {
                    AcknowledgeDueType = acknowledgeDueType,
                    AcknowledgeDueDate = acknowledgeDueDate,
                    AcknowledgeDueDaysAfterIssue = acknowledgeDaysAfterIssue,
                    AcknowledgeDueReminderDaysCount = acknowledgeReminderDaysBefore,
                    ResponseDueActiveType = responseDueType,
                    ResponseDueDate = responseDueDate,
                    ResponseDueDaysAfterIssue = responseDaysAfterIssue,
                    ResponseDueReminderDaysCount = responseReminderDaysBefore,
                    IssueDueDate = issueDueDate,
                    IssueDueReminderDaysCount = issueReminderDaysBefore
                };
            }
            /// <summary>
            /// Code, TemplateType, SubtypeId and TemplateId are not set by either constructor.
            /// Code, SubtypeId and TemplateId stay null, and TemplateType holds the enum's default
            /// value.
            /// </summary>
            public System.Guid Id { get; set; }
            public string Code { get; set; }
            public string Name { get; set; }
            public string Comment { get; set; }
            public string ClassificationLabel { get; set; }
            public TemplateType TemplateType { get; set; }
            public System.Guid? SubtypeId { get; set; }
            public System.Guid? TemplateId { get; set; }

            /// <summary>
            /// Never null after construction, because both constructors assign it.
            /// </summary>
            public SchedulingSettings Scheduler { get; set; }

            public ICollection<DraftTemplatableProperty> TemplatableProperties { get; set; }

            public ICollection<Recipient> Recipients { get; set; }

            /// <summary>
            /// Recipients and attachments are removed by plain Guid here, while the RFI and package
            /// draft requests wrap deletion ids in GuidBox.
            /// </summary>
            public ICollection<System.Guid> RecipientsToDelete { get; set; }

            public ICollection<AttachmentToAdd> Attachments { get; set; }

            public ICollection<System.Guid> AttachmentsToDelete { get; set; }

            /// <summary>
            /// The saved package's Guid comes back through this response.
            /// </summary>
            [RelatedClass("SaveCorrDraft_Resp", "SaveCorrDraftResp")]
            public SaveCorrespondenceDraftResponse Response { get; set; }

            /// <summary>
            /// Shadows the Operations-level DraftTemplatableProperty inside this class, and names
            /// the template by Guid instead of by sequence number.
            /// </summary>
            public class DraftTemplatableProperty
            {
                public System.Guid TemplateId { get; set; }
                public string Value { get; set; }
            }

            /// <summary>
            /// Every member is nullable, so any due date, day count or due type that was not given
            /// stays null.
            /// </summary>
            public class SchedulingSettings
            {
                public ActiveDueDateType? AcknowledgeDueType { get; set; }
                public System.DateTime? AcknowledgeDueDate { get; set; }
                public int? AcknowledgeDueDaysAfterIssue { get; set; }
                public int? AcknowledgeDueReminderDaysCount { get; set; }
                public ActiveDueDateType? ResponseDueActiveType { get; set; }
                public System.DateTime? ResponseDueDate { get; set; }
                public int? ResponseDueDaysAfterIssue { get; set; }
                public int? ResponseDueReminderDaysCount { get; set; }
                public System.DateTime? IssueDueDate { get; set; }
                public int? IssueDueReminderDaysCount { get; set; }
            }

            /// <summary>
            /// Id is not set explicitly, so a new Recipient carries Guid.Empty until assigned. The
            /// person is named by PersonUri, where DraftRecipient uses Uri.
            /// </summary>
            public class Recipient
            {
                public System.Guid Id { get; set; }
                public string PersonUri { get; set; }
                public string PersonEmail { get; set; }
                public ProjectParticipantRole? PersonRole { get; set; }
                public string PersonRoleTitle { get; set; }
                public string Comment { get; set; }
                public bool? IsAcknowledgeRequired { get; set; }
                public bool? IsResponseRequired { get; set; }
                public System.Guid? ProjectLinkId { get; set; }
                public System.Guid? LinkInviteId { get; set; }
            }
        }

        /// <summary>
        /// Returned through the request's Response relation and holds only the package Guid.
        /// </summary>
        [LegacyName("SaveCorrDraft_OpResp")]
        public class SaveCorrespondenceDraftResponse
        {
            public System.Guid PackageId { get; set; }
        }

        #endregion SaveCorrespondenceDraft

        #region SaveCorrespondenceResponse

        /// <summary>
        /// Its collections are not created by a constructor, so all three stay null until the
        /// caller assigns them.
        /// </summary>
        [LegacyName("SaveCorrespondenceResponse_OpReq")]
        public class SaveCorrespondenceResponseRequest : IOperationRequest
        {
            public Guid ResponseId { get; set; }
            public string Comment { get; set; }
            public ICollection<AttachmentToAdd> AddedAttachments { get; set; }
            public ICollection<AttachmentToRemove> RemovedAttachments { get; set; }
            public ICollection<Property> PropertiesToCreateOrUpdate { get; set; }
            /// <summary>
            /// AttachmentToAdd and AttachmentToRemove are nested here, so outside this class they
            /// must be reached through SaveCorrespondenceResponseRequest.
            /// </summary>
            public class AttachmentToAdd
            {
                public Guid FileId { get; set; }
            }

            public class AttachmentToRemove
            {
                /// <summary>
                /// An attachment is removed by the Guid of its incoming response file, not by the
                /// file's own Guid.
                /// </summary>
                public Guid IncomingCorrResponseFileId { get; set; }
            }
        }

        /// <summary>
        /// Unlike the answer-review wrapper, this one takes a ready-made request from the caller
        /// and does not build it.
        /// </summary>
        public sealed class SaveCorrespondenceResponseClass : ISaveCorrespondenceResponseClass
        {
            readonly Client m_client;
            internal SaveCorrespondenceResponseClass(Client client)
            {
                m_client = client;
            }
            public void Execute(string repositoryId, SaveCorrespondenceResponseRequest request, string authenticationToken = null)
            {
                m_client.Create(request, repositoryId, authenticationToken, true);
            }

            public async Task ExecuteAsync(string repositoryId, SaveCorrespondenceResponseRequest request, string authenticationToken = null, CancellationToken cancellationToken = default(CancellationToken))
            {
                // The lambda lists all five request properties, so each must be in that list to be
                // sent on the async path.
                await m_client.AsyncOperationExecuteAsync(repositoryId, request, x => new { x.ResponseId, x.Comment, x.AddedAttachments, x.RemovedAttachments, x.PropertiesToCreateOrUpdate }, authenticationToken, null, cancellationToken).ConfigureAwait(false);
            }

        }
        #endregion SaveCorrespondenceResponse

        #region SaveDraft

        /// <summary>
        /// ParentId is nullable, so a folder can be saved without a parent.
        /// </summary>
        public class DraftFolder
        {
            public Guid Id { get; set; }
            public Guid? ParentId { get; set; }
            public string Name { get; set; }
            public PackageFolderType Type { get; set; }
        }

        /// <summary>
        /// Renames the folder with the given Id to Name.
        /// </summary>
        public class DraftFolderToRename
        {
            public Guid Id { get; set; }
            public string Name { get; set; }
        }

        /// <summary>
        /// FolderId and Type are both nullable, so a move may leave either unset.
        /// </summary>
        public class ItemToMove
        {
            public Guid Id { get; set; }
            public Guid? FolderId { get; set; }
            public PackageItemType? Type { get; set; }
        }

        /// <summary>
        /// Used for both new and updated items. IsDeleted and the optional OriginFileId and
        /// RevisionSetId travel with each item.
        /// </summary>
        public class DraftItem
        {
            public Guid Id { get; set; }
            public Guid? FolderId { get; set; }
            public Guid FileId { get; set; }
            public PackageItemType Type { get; set; }
            public string ExternalId { get; set; }
            public Guid? OriginFileId { get; set; }
            public Guid? RevisionSetId { get; set; }
            public bool IsDeleted { get; set; }
            public string Name { get; set; }
        }

        /// <summary>
        /// Links a value to an item by ItemId. The template is named by the nullable
        /// TemplateSequenceNumber next to the obsolete Guid TemplateId.
        /// </summary>
        public class DraftAttribute
        {
            [Obsolete("160526 Left so PW client could still use previous version of server. Should remove after PW client release.")]
            public System.Guid TemplateId { get; set; }
            public int? TemplateSequenceNumber { get; set; }
            public System.Guid ItemId { get; set; }
            public string Value { get; set; }
        }

        public class DraftRecipient
        {
            /// <summary>
            /// Id starts as Guid.Empty.
            /// </summary>
            public DraftRecipient()
            {
                Id = Guid.Empty;
            }

            public Guid Id { get; set; }
            public Guid? LinkInviteId { get; set; }
            public Guid? ProjectLinkId { get; set; }
            public string PersonEmail { get; set; }
            public string Uri { get; set; }
            public ProjectParticipantRole? PersonRole { get; set; }
            public string PersonRoleTitle { get; set; }
            public string Comment { get; set; }
            public bool? IsAcknowledgeRequired { get; set; }
            public bool? IsResponseRequired { get; set; }
        }

        /// <summary>
        /// Differs from DraftRecipient by a required RFIRecipientType and by having no comment or
        /// acknowledge and response flags.
        /// </summary>
        public class DraftRfiRecipient
        {
            /// <summary>
            /// Like DraftRecipient, Id starts as Guid.Empty.
            /// </summary>
            public DraftRfiRecipient()
            {
                Id = Guid.Empty;
            }

            public Guid Id { get; set; }
            public Guid? LinkInviteId { get; set; }
            public Guid? ProjectLinkId { get; set; }
            public string PersonEmail { get; set; }
            public string Uri { get; set; }
            public RFIRecipientType RecipientType { get; set; }
            public ProjectParticipantRole? PersonRole { get; set; }
            public string PersonRoleTitle { get; set; }
        }

        /// <summary>
        /// Wraps a single Guid so that id lists are sent as lists of objects. Every ToDelete
        /// collection of the RFI and package draft requests uses it.
        /// </summary>
        public class GuidBox
        {
            public Guid Id { get; set; }
        }

        /// <summary>
        /// DraftQuestion and DraftQuestionToEdit have the same members. They go into separate
        /// lists, Questions and QuestionsToEdit, so their role depends on the list that holds them.
        /// </summary>
        public class DraftQuestion
        {
            public Guid Id { get; set; }
            public string Text { get; set; }
            public string FoundBy { get; set; }
            public DateTime? FoundDate { get; set; }
            public PackageQuestionPriority Priority { get; set; }
        }

        /// <summary>
        /// Keyed by an Int32 template sequence number. SaveRfiDraftRequest uses this type, not the
        /// Guid-keyed one nested in SaveCorrespondenceDraftRequest.
        /// </summary>
        public class DraftTemplatableProperty
        {
            public Int32 PropertyTemplateSequenceNumber { get; set; }
            public String Value { get; set; }
        }

        public class DraftQuestionToEdit
        {
            public Guid Id { get; set; }
            public string Text { get; set; }
            public string FoundBy { get; set; }
            public DateTime? FoundDate { get; set; }
            public PackageQuestionPriority Priority { get; set; }
        }

        /// <summary>
        /// Ties the attachment Id to the question given by QuestionId.
        /// </summary>
        public class DraftAttachmentToAdd
        {
            public Guid Id { get; set; }
            public Guid QuestionId { get; set; }
        }

        [LegacyName("SaveThisRfiDraft_RFI_OpReq")]
        public class SaveRfiDraftRequest : IOperationRequest
        {
            /// <summary>
            /// All nine collection properties become empty lists and TemplateType becomes
            /// NoTemplate. Package and PackageId stay null until a later constructor or the caller
            /// sets them.
            /// </summary>
            public SaveRfiDraftRequest()
            {
                Files = new List<File>();
                Recipients = new List<Operations.DraftRfiRecipient>();
                RecipientsToDelete = new List<Operations.GuidBox>();
                Questions = new List<DraftQuestion>();
                QuestionsToEdit = new List<DraftQuestionToEdit>();
                QuestionsToDelete = new List<Operations.GuidBox>();
                TemplatableProperties = new List<Operations.DraftTemplatableProperty>();
                Attachments = new List<DraftAttachmentToAdd>();
                AttachmentsToDelete = new List<Operations.GuidBox>();
                TemplateType = TemplateType.NoTemplate;
            }

            /// <summary>
            /// Sets only PackageId; Package stays null.
            /// </summary>
            public SaveRfiDraftRequest(System.Guid pckgId)
                : this()
            {
                PackageId = pckgId;
            }

            /// <summary>
            /// Builds an OutgoingRFI instead of setting PackageId, which therefore stays null. A
            /// null pckgId becomes Guid.Empty, and a null projectId leaves Project null. For
            /// example, (null, "Q", g) gives Package.Id = Guid.Empty and Package.Project.Id = g.
            /// </summary>
            public SaveRfiDraftRequest(Guid? pckgId, string name, Guid? projectId, Guid? forwardedFromIncomingRfiId = null,
                string comment = null, string classificationLabel = null,
                ActiveDueDateType? acknowledgeDueActiveType = null, int? acknowledgeDueDaysAfterIssue = null,
                ActiveDueDateType? responseDueActiveType = null, DateTime? acknowledgeDueDate = null,
                int? acknowledgeDueReminderDaysCount = null, int? responseDueDaysAfterIssue = null,
                DateTime? responseDueDate = null, int? responseDueReminderDaysCount = null, string code = null) : this()
            {
                Package = new OutgoingRFI()
                {
                    Id = pckgId ?? Guid.Empty,
                    Code = code,
                    Project = projectId.HasValue ? new Project() { Id = projectId.Value } : null,
                    Name = name,
                    ForwardedFromIncomingRfiId = forwardedFromIncomingRfiId,
                    Comment = comment,
                    ClassificationLabel = classificationLabel,
                    AcknowledgeDueActiveType = acknowledgeDueActiveType,
                    AcknowledgeDueDaysAfterIssue = acknowledgeDueDaysAfterIssue,
                    AcknowledgeDueDate = acknowledgeDueDate,
                    AcknowledgeDueReminderDaysCount = acknowledgeDueReminderDaysCount,
                    ResponseDueActiveType = responseDueActiveType,
                    ResponseDueDaysAfterIssue = responseDueDaysAfterIssue,
                    ResponseDueDate = responseDueDate,
                    ResponseDueReminderDaysCount = responseDueReminderDaysCount
                };
            }

            /// <summary>
            /// Package and Files use RelatedClass with Direction.ReadOnly and an extra true
            /// argument.
            /// </summary>
            [RelatedClass("SaveThisRfiDraft_OutRFI", "OutRFI", Direction.ReadOnly, true)]
            public BTSTypes.OutgoingRFI Package { get; set; }
            public ICollection<DraftRfiRecipient> Recipients { get; set; }
            public ICollection<DraftTemplatableProperty> TemplatableProperties { get; set; }
            public ICollection<DraftQuestion> Questions { get; set; }
            public ICollection<DraftQuestionToEdit> QuestionsToEdit { get; set; }
            public ICollection<GuidBox> RecipientsToDelete { get; set; }
            public ICollection<GuidBox> QuestionsToDelete { get; set; }
            public ICollection<DraftAttachmentToAdd> Attachments { get; set; }
            public ICollection<GuidBox> AttachmentsToDelete { get; set; }

            [RelatedClass("SaveThisRfiDraft_File", "File", Direction.ReadOnly, true)]
            public ICollection<File> Files { get; set; }
            public System.Guid? PackageId { get; set; }
            public TemplateType TemplateType { get; set; }
            public Guid? TemplateId { get; set; }

            #region Response
            /// <summary>
            /// The save result comes back as a SaveDraftResponse through this relation.
            /// </summary>
            [RelatedClass("SaveThisRfiDraft_Resp", "SaveThisRfiDraftResp")]
            public SaveDraftResponse Response { get; set; }
            #endregion

            #region Helpers

            /// <summary>
            /// Uses ICollection.Add, so this works whatever collection type RecipientsToDelete
            /// holds, as long as it is not null.
            /// </summary>
            public void AddRecipientToDelete(Guid id)
            {
                RecipientsToDelete.Add(new GuidBox() { Id = id });
            }

            /// <summary>
            /// Needs AttachmentsToDelete to still be a List&lt;GuidBox&gt;, as the constructor
            /// makes it: any other collection type makes the cast throw InvalidCastException. Each
            /// id becomes one GuidBox appended in order, so ids {a, b} add two entries.
            /// </summary>
            public void AddAttachmentsToDelete(IEnumerable<Guid> ids)
            {
                ((List<GuidBox>)AttachmentsToDelete).AddRange(ids.Select(id => new GuidBox() { Id = id }));
            }

            /// <summary>
            /// Same List&lt;GuidBox&gt; precondition as AddAttachmentsToDelete, applied to
            /// RecipientsToDelete.
            /// </summary>
            public void AddRecipientsToDelete(IEnumerable<Guid> ids)
            {
                ((List<GuidBox>)RecipientsToDelete).AddRange(ids.Select(id => new GuidBox() { Id = id }));
            }

            /// <summary>
            /// Single-id form that goes through ICollection.Add, with no cast.
            /// </summary>
            public void AddQuestionToDelete(Guid id)
            {
                QuestionsToDelete.Add(new GuidBox() { Id = id });
            }

            /// <summary>
            /// Same List&lt;GuidBox&gt; precondition as the other list helpers, here on
            /// QuestionsToDelete. A null ids throws from Select before anything is added.
            /// </summary>
            public void AddQuestionsToDelete(IEnumerable<Guid> ids)
            {
                ((List<GuidBox>)QuestionsToDelete).AddRange(ids.Select(id => new GuidBox() { Id = id }));
            }
            #endregion
        }
        #endregion SaveDraft

        [LegacyName("SaveThisDraft_OpReq")]
        public partial class SaveDraftRequest : IOperationRequest
        {
            /// <summary>
            /// Creates an empty list for each collection assigned here and sets TemplateType to
            /// NoTemplate. Package and PackageId are left null.
            /// </summary>
            public SaveDraftRequest()
            {
                Folders = new List<DraftFolder>();
                FoldersToRename = new List<DraftFolderToRename>();
                FoldersToDelete = new List<GuidBox>();
                Items = new List<DraftItem>();
                ItemsToDelete = new List<GuidBox>();
                ItemsToMove = new List<ItemToMove>();
                ItemsToUpdate = new List<DraftItem>();
                Attributes = new List<DraftAttribute>();
                AttributesToDelete = new List<GuidBox>();
                Files = new List<File>();
                Recipients = new List<DraftRecipient>();
                RecipientsToDelete = new List<GuidBox>();
                TemplateType = TemplateType.NoTemplate;
            }

            /// <summary>
            /// Sets only PackageId and leaves Package null.
            /// </summary>
            public SaveDraftRequest(System.Guid pckgId)
                : this()
            {
                PackageId = pckgId;
            }

            /// <summary>
            /// Builds the OutgoingPackage and leaves PackageId null. A null pckgId becomes
            /// Guid.Empty, a null projectId gives a null Project, and isConfidential defaults to
            /// false.
            /// </summary>
            public SaveDraftRequest(Guid? pckgId, string name, Guid? projectId, string classificationLabel = null,
                Guid? purposeTemplateId = null, string comment = null,
                DateTime? issueDueDate = null, int? issueReminderDaysBefore = null,
                ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null,
                int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null,
                ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null,
                int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null,
                Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplateId = null,
                Guid? dxmRowId = null, bool isConfidential = false, string code = null) : this()
            {
                Package = new OutgoingPackage()
                {
                    Id = pckgId ?? Guid.Empty,
                    Code = code,
                    Name = name,
                    Project = projectId.HasValue ? new Project() { Id = projectId.Value } : null,
                    PurposeTemplate = new ProjectPurpose() { Id = purposeTemplateId ?? Guid.Empty },
                    Comment = comment,
                    ClassificationLabel = classificationLabel,
                    IssueDueDate = issueDueDate,
                    IssueDueReminderDaysCount = issueReminderDaysBefore,
                    AcknowledgeDueActiveType = acknowledgeDueType,
                    AcknowledgeDueDate = acknowledgeDueDate,
                    AcknowledgeDueDaysAfterIssue = acknowledgeDaysAfterIssue,
                    AcknowledgeDueReminderDaysCount = acknowledgeReminderDaysBefore,
                    ResponseDueActiveType = responseDueType,
                    ResponseDueDate = responseDueDate,
                    ResponseDueDaysAfterIssue = responseDaysAfterIssue,
                    ResponseDueReminderDaysCount = responseReminderDaysBefore,
                    IsConfidential = isConfidential
                };

                // The attribute-template set, cover-letter template and DxMatrixRow are each
                // attached only when their id has a value; otherwise this constructor leaves them
                // unset. For example, dxmRowId = g yields Package.DxMatrixRow.Id = g.
                if (projectItemAttributeTemplatesSetId.HasValue)
                {
                    Package.PackageItemAttributeTemplatesSet = new PackageItemAttributeTemplatesSet() { Id = projectItemAttributeTemplatesSetId.Value };
                }

                if (coverletterTemplateId.HasValue)
                {
                    Package.CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate() { Id = coverletterTemplateId.Value };
                }

                if (dxmRowId.HasValue)
                {
                    Package.DxMatrixRow = new DxMatrixRow() { Id = dxmRowId.Value };
                }
            }

            /// <summary>
            /// Marked ReadOnly with the same extra true argument as the RFI request's Package.
            /// </summary>
            [RelatedClass("SaveThisDraft_OP", "OP", Direction.ReadOnly, true)]
            public OutgoingPackage Package { get; set; }
            public ICollection<DraftFolder> Folders { get; set; }
            public ICollection<DraftFolderToRename> FoldersToRename { get; set; }
            public ICollection<GuidBox> FoldersToDelete { get; set; }
            /// <summary>
            /// Each ItemToMove gives an item Id and optional target FolderId and Type.
            /// </summary>
            public ICollection<ItemToMove> ItemsToMove { get; set; }
        }

    }
}
