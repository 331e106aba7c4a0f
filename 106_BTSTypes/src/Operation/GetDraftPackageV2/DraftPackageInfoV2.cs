/*
 * Describes a draft package for the V2 draft-package operation. DraftInfoV2 is the root: it holds
 * the draft's own fields, references to project, participant, scheduling, matrix and template
 * objects, and lists of recipients, folders, items and the classifications, cover letters,
 * purposes and attribute templates offered for the draft. Items nest a file with bindings,
 * attribute values and responses, and DxMRowData nests its own attribute, recipient and id-box
 * types. Every type is a set of auto-properties whose only logic is collection initializers.
 * PersonInfo, FileInfo, ItemInfo and several other names also exist, with different members, in
 * GetIncomingPackage, so a file that imports both namespaces gets ambiguous-name errors.
 */
using System;
using System.Collections.Generic;
using static BTSTypes.Operations;
using BRIRIBEX.Model.Enum;

namespace BTSTypes.Operation.GetDraftPackageV2
{
    /// <summary>
    /// Root of the draft graph. Its seven collections start as empty Lists, so code can add to them
    /// at once unless a setter assigns null; the single-object references all start null.
    /// </summary>
    public class DraftInfoV2
    {
        /// <summary>
        /// Id and TemplateId are nullable but ProjectId is not, so an unassigned instance has Id
        /// null and ProjectId Guid.Empty.
        /// </summary>
        public Guid? Id { get; set; }
        public string Code { get; set; }
        public Guid ProjectId { get; set; }
        public Guid? TemplateId { get; set; }
        public TemplateType TemplateType { get; set; }
        /// <summary>
        /// Resolves to this namespace's RelatedVersionedPackageInfo, which holds only an item list,
        /// not the GetIncomingPackage type of the same name.
        /// </summary>
        public RelatedVersionedPackageInfo RelatedVersionedPackageInfo { get; set; }
        public int PackageVersion { get; set; }
        /// <summary>
        /// Nullable here, while IncomingPackageInfoV2.RelatedPackageId is a plain Guid.
        /// </summary>
        public Guid? RelatedPackageId { get; set; }
        public DxMatrixInfo CurrentDxMatrix { get; set; }
        public DxMRowInfo DxMatrixRow { get; set; }
        public string Subject { get; set; }
        public string Comments { get; set; }
        public string SelectedClassification { get; set; }
        public bool IsClassificationRequired { get; set; }
        public bool IsConfidential { get; set; }
        /// <summary>
        /// ParticipantInfo pairs an Id with this namespace's PersonInfo, the variant that has
        /// PersonUri.
        /// </summary>
        public ParticipantInfo SentForReviewBy { get; set; }
        public ParticipantInfo SentForReviewTo { get; set; }
        /// <summary>
        /// Null until assigned; SchedulingSettings keeps every due-date field nullable.
        /// </summary>
        public SchedulingSettings Scheduler { get; set; }
        public DateTime? CreatedDate { get; set; }
        public ParticipantInfo CreatedBy { get; set; }
        public DateTime? LastModifiedDate { get; set; }
        public ParticipantInfo LastModifiedBy { get; set; }
        public CoverLetterTemplate SelectedCoverLetterTemplate { get; set; }
        public ParticipantPermissions Permissions { get; set; }
        public PurposeTemplate SelectedPurpose { get; set; }
        /// <summary>
        /// Enum properties default to the enum's zero value when never set.
        /// </summary>
        public IssueStatus IssueStatus { get; set; }
        public DraftReviewState DraftReviewState { get; set; }
        public string ReviewComment { get; set; }
        public ProjectCommonInfo ProjectInfo { get; set; }
        public PersonInfo CurrentParticipantUserInfo { get; set; }
        /// <summary>
        /// Mixes a participant record from this namespace with recipient records from
        /// GetIncomingPackage.
        /// </summary>
        public ForwardPackageContentAccessData ForwardPackageContentAccessData { get; set; }
        /// <summary>
        /// The Selected* properties hold whole objects, and SelectedClassification is a bare
        /// string, not an index into these lists, so nothing in these types ties a selection to its
        /// list.
        /// </summary>
        public ICollection<ClassificationInfo> AvailableClassifications { get; set; } = new List<ClassificationInfo>();
        public ICollection<CoverLetterTemplate> AvailableCoverLetterTemplates { get; set; } = new List<CoverLetterTemplate>();
        public ICollection<PurposeTemplate> AvailablePurposes { get; set; } = new List<PurposeTemplate>();
        public ICollection<OutgoingRecipientInfo> Recipients { get; set; } = new List<OutgoingRecipientInfo>();
        public ICollection<ItemAttributeTemplate> AttributeTemplates { get; set; } = new List<ItemAttributeTemplate>();
        public ICollection<FolderInfo> Folders { get; set; } = new List<FolderInfo>();
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
    }

    /// <summary>
    /// Refers to IncomingRecipientInfo by a qualified name because GetIncomingPackage is not
    /// imported in this file.
    /// </summary>
    public class ForwardPackageContentAccessData
    {
        public ProjectParticipantInfo CurrentProjectParticipant { get; set; }
        public bool IsIncPackageRecalled { get; set; }
        /// <summary>
        /// Uses the non-V2 recipient type, which has PersonId and a non-nullable
        /// ProjectParticipantId.
        /// </summary>
        public ICollection<Operation.GetIncomingPackage.IncomingRecipientInfo> IncomingRecipientInfos { get; set; } = new List<Operation.GetIncomingPackage.IncomingRecipientInfo>();        
    }

    public class ProjectParticipantInfo
    {
        public Guid Id{ get; set; }
        public ProjectParticipantRole Role { get; set; }
    }

    /// <summary>
    /// Template for item attributes; SequenceNumber orders it, and
    /// ItemAttributeInfo.TemplateSequenceNumber carries the matching value on an item attribute.
    /// </summary>
    public sealed class ItemAttributeTemplate
    {
        public Guid Id { get; set; }
        public int SequenceNumber { get; set; }
        public string Name { get; set; }
        public AttributeDataType DataType { get; set; }
        public bool IsValueRequired { get; set; }
        public FileSystemAttributeType FileSystemAttributeType { get; set; }
        /// <summary>
        /// No initializer, so this is null unless assigned, unlike
        /// PackageItemAttributeTemplateInfo.PredefinedValues, which starts empty.
        /// </summary>
        public ICollection<PredefinedValue> PredefinedValues { get; set; }
        public bool IsPwAttribute { get; set; }
    }

    public sealed class RelatedVersionedPackageInfo
    {
        /// <summary>
        /// No initializer; readers must allow for null.
        /// </summary>
        public ICollection<ItemInfo> RelatedVersionedPackageItems { get; set; }
    }

    public sealed class PredefinedValue
    {
        public string Value { get; set; }
        public string Description { get; set; }
    }

    public sealed class DxMatrixInfo
    {
        public bool IsActive { get; set; }

        public Guid Id { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Both string collections lack initializers and start null.
        /// </summary>
        public ICollection<string> Attributes { get; set; }

        public ICollection<string> AttributesPresent { get; set; }
    }

    public sealed class ClassificationInfo
    {
        public string Value { get; set; }
    }

    public sealed class ProjectCommonInfo
    {
        public Guid Id { get; set; }
        public string Uri { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsExtendedVisibilityEnabled { get; set; }
    }

    /// <summary>
    /// Three due-date groups, all nullable. The issue group has only an absolute date and a
    /// reminder count. The acknowledge and response groups each add an ActiveDueDateType selector
    /// and a days-after-issue count next to the absolute date.
    /// </summary>
    public sealed class SchedulingSettings
    {
        public DateTime? IssueDueDate { get; set; }
        public int? IssueDueReminderDaysCount { get; set; }

        /// <summary>
        /// Acknowledge group: the selector, the day count and the absolute date are stored side by
        /// side, and nothing here keeps them in step.
        /// </summary>
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }

        public ActiveDueDateType? ResponseDueActiveType { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }
    }
    /// <summary>
    /// Four independent flags; all are false on a new instance.
    /// </summary>
    public class ParticipantPermissions
    {
        public bool CanModify { get; set; }
        public bool CanIssue { get; set; }
        public bool CanReceive { get; set; }
        public bool IsAdmin { get; set; }
    }

    public sealed class CoverLetterTemplate
    {
        public Guid Id { get; set; }
        public string Description { get; set; }
        public bool IsDefault { get; set; }
        public string FileName { get; set; }
    }

    /// <summary>
    /// Carries its own IsConfidential flag, separate from DraftInfoV2.IsConfidential; no code here
    /// links them.
    /// </summary>
    public sealed class PurposeTemplate
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public bool IsAcknowledgementExpected { get; set; }
        public bool IsResponseExpected { get; set; }
        public bool IsConfidential { get; set; }
    }

    public sealed class ParticipantInfo
    {
        public Guid Id { get; set; }
        public PersonInfo UserInfo { get; set; }
    }

    /// <summary>
    /// Has PersonUri and no company name, the reverse of GetIncomingPackage.PersonInfo.
    /// </summary>
    public sealed class PersonInfo
    {
        public string PersonName { get; set; }
        public string PersonSurname { get; set; }
        public string PersonUri { get; set; }
        public string PersonEmail { get; set; }
    }

    /// <summary>
    /// Unlike GetIncomingPackage.FileInfo, this one has SourceType and initializes Bindings to an
    /// empty List. Type is nullable, and Size is a long.
    /// </summary>
    public sealed class FileInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public FileType? Type { get; set; }
        public string Url { get; set; }
        public string ThumbnailUrl { get; set; }
        public long Size { get; set; }
        public FileSourceType SourceType { get; set; }
        public ICollection<FileBindingInfo> Bindings { get; set; } = new List<FileBindingInfo>();
    }

    public sealed class FileBindingInfo
    {
        public Guid Id { get; set; }
        public FileSourceType BindingType { get; set; }
        public string BindingUrl { get; set; }
        public int Revision { get; set; }
    }

    /// <summary>
    /// Person details are flattened onto the recipient rather than nested in a PersonInfo. Id, the
    /// link ids, the role and the three event dates are nullable, so an unset value reads as null.
    /// </summary>
    public sealed class OutgoingRecipientInfo
    {
        public Guid? Id { get; set; }
        public bool IsAcknowledgeRequired { get; set; }
        public bool IsResponseRequired { get; set; }
        public ProjectLinkStatus LinkInviteStatus { get; set; }
        public Guid? LinkInviteId { get; set; }

        public string ProjectName { get; set; }
        public Guid? ProjectLinkId { get; set; }
        public string PersonName { get; set; }
        public string PersonSurname { get; set; }
        public string PersonEmail { get; set; }
        public string PersonCompanyName { get; set; }
        public string PersonRoleTitle { get; set; }
        public string Comment { get; set; }
        public bool FromDxM { get; set; }
        public DateTime? AcknowledgedDate { get; set; }
        public DateTime? RespondedDate { get; set; }
        public ProjectParticipantRole? PersonRole { get; set; }
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }
    }

    public sealed class DxMRowInfo
    {
        public string RowName { get; set; }
        public Guid MatrixId { get; set; }
        public Guid Id { get; set; }
        public string PurposeName { get; set; }
        public DxMRowData Data { get; set; }
    }

    /// <summary>
    /// Inside this class, the simple name Attribute means the nested class and hides
    /// System.Attribute.
    /// </summary>
    public class DxMRowData
    {
        public int RowNumber { get; set; }
        public int MaxRespPeriod { get; set; }
        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();
        public ICollection<Recipient> Recipients { get; set; } = new List<Recipient>();

        public class Attribute
        {
            public string Name { get; set; }
            public string Value { get; set; }
        }

        public class Recipient
        {
            public string ColumnLetter { get; set; }
            /// <summary>
            /// An int, unlike the Guid ids used by the other recipient types.
            /// </summary>
            public int Id { get; set; }
            public string Email { get; set; }
            public string ProjectCode { get; set; }
            public string ResponseType { get; set; }
            public string Comment { get; set; }
            /// <summary>
            /// Each id is wrapped in an IntBox and read through its Value.
            /// </summary>
            public ICollection<IntBox> AdditionalReviewIds { get; set; } = new List<IntBox>();
        }

        public class IntBox
        {
            public int Value { get; set; }
        }
    }

    /// <summary>
    /// Id and ParentFolderId are nullable, so a folder can exist without an id or a parent.
    /// Deletion is a flag, not removal from the list.
    /// </summary>
    public sealed class FolderInfo
    {
        public Guid? Id { get; set; }
        public Guid? TemplateFolderId { get; set; }
        public string Name { get; set; }
        public PackageFolderType Type { get; set; }
        public Guid? ParentFolderId { get; set; }
        public bool IsDeleted { get; set; }
    }

    /// <summary>
    /// Uses this namespace's FileInfo. FolderId is a plain Guid, while FolderInfo.Id is nullable.
    /// </summary>
    public sealed class ItemInfo
    {
        public Guid? Id { get; set; }
        public Guid? TemplateItemId { get; set; }
        public string Name { get; set; }
        public PackageItemType Type { get; set; }
        public FileInfo File { get; set; }
        public Guid FolderId { get; set; }
        public string Path { get; set; }
        public string ExternalId { get; set; }
        public int OriginFileRevision { get; set; }
        public Guid RevisionSetId { get; set; }
        public int RevisionNumber { get; set; }
        public bool IsDeleted { get; set; }
        public ICollection<ItemAttributeInfo> Attributes { get; set; } = new List<ItemAttributeInfo>();
        public ICollection<ResponseInfo> Responses { get; set; } = new List<ResponseInfo>();
    }

    /// <summary>
    /// Carries both the template's id and its sequence number, copied onto each value.
    /// </summary>
    public sealed class ItemAttributeInfo
    {
        public Guid? Id { get; set; }
        public string Name { get; set; }
        public string Value { get; set; }
        public int TemplateSequenceNumber { get; set; }
        public AttributeDataType DataType { get; set; }
        public Guid PackageItemAttributeTemplateId { get; set; }
    }

    /// <summary>
    /// Refers to the item and the recipient by id only, not by object.
    /// </summary>
    public sealed class ResponseInfo
    {
        public Guid Id { get; set; }
        public Guid ItemId { get; set; }
        public ResponseTypeInfo ResponseType { get; set; }
        public Guid RecipientId { get; set; }
    }

    public sealed class ResponseTypeInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public ResponseType Type { get; set; }
    }

}
