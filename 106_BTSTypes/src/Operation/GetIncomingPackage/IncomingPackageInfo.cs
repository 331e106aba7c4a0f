/*
 * Describes an incoming package as read by a recipient. IncomingPackageInfoV2 is the root: it
 * carries issue, due-date, recall and version fields plus lists of recipients, package attributes,
 * folders, items, possible responses, attribute templates, related versioned packages and
 * forwarded packages. Each item holds a file, attribute values and responses. A response holds a
 * recipient reference, additional reviews and response files, and these wrap FileInfo records with
 * bindings. IncomingRecipientInfo and IncomingRecipientInfoV2 both implement
 * IIncomingRecipientInfo, and only the V2 form is used by IncomingPackageInfoV2. All types are
 * auto-property bags whose only logic is list initializers.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;

namespace BTSTypes.Operation.GetIncomingPackage
{
    /// <summary>
    /// Has PersonCompanyName and no PersonUri, unlike the draft namespace's PersonInfo.
    /// </summary>
    public sealed class PersonInfo
    {
        public string PersonName { get; set; }
        public string PersonSurname { get; set; }
        public string PersonEmail { get; set; }
        public string PersonCompanyName { get; set; }
    }

    /// <summary>
    /// ResponseDueDate is a plain DateTime, so it reads as DateTime.MinValue when unset.
    /// CommitedDate is nullable, and IsChangedAfterIncludeInResponse is a three-state bool?.
    /// </summary>
    public sealed class AdditionalReviewsInfo
    {
        public Guid Id { get; set; }
        public string Comment { get; set; }
        public DateTime? CommitedDate { get; set; }
        public DateTime ResponseDueDate { get; set; }
        public bool? IsChangedAfterIncludeInResponse { get; set; }
        public bool IsDeleted { get; set; }
        public Guid RecipientId { get; set; }
        public ResponseTypeInfo ResponseType { get; set; }
        public ICollection<ResponseFileInfo> Files { get; set; } = new List<ResponseFileInfo>();
    }

    /// <summary>
    /// Bindings has no initializer here, so it is null unless assigned, and there is no SourceType.
    /// </summary>
    public sealed class FileInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public FileType? Type { get; set; }
        public string Url { get; set; }
        public string ThumbnailUrl { get; set; }
        public long Size { get; set; }
        public ICollection<FileBindingInfo> Bindings { get; set; }
    }

    public sealed class FileBindingInfo
    {
        public Guid Id { get; set; }
        public FileSourceType BindingType { get; set; }
        public string BindingUrl { get; set; }
        private bool IsSource { get; set; }
        public int Revision { get; set; }
    }

    /// <summary>
    /// ProjectParticipantId and PersonId are non-nullable Guids here. IncomingRecipientInfoV2 makes
    /// the first nullable and drops the second.
    /// </summary>
    public sealed class IncomingRecipientInfo : IIncomingRecipientInfo
    {
        public Guid Id { get; set; }
        public Guid ProjectParticipantId { get; set; }
        public Guid? RecipientUri { get; set; }
        public bool IsAcknowledgeRequired { get; set; }
        public DateTime? AcknowledgedDate { get; set; }
        public bool IsResponseRequired { get; set; }
        public bool IsAdvisoryRecipient { get; set; }
        public bool IsStandartRecipient { get; set; }
        public DateTime? RespondedDate { get; set; }
        public Guid PersonId { get; set; }
        public string PersonName { get; set; }
        public string PersonSurname { get; set; }
        public string PersonEmail { get; set; }
        public ProjectParticipantRole? PersonRole { get; set; }
        public string PersonRoleTitle { get; set; }
        public string Comment { get; set; }
        public DateTime? RejectedDate { get; set; }
        /// <summary>
        /// The delegation target id is nullable; IsDelegate is a separate flag, and no code here
        /// ties the two together.
        /// </summary>
        public Guid? DelegatedToId { get; set; }
        public bool IsDelegate { get; set; }
        public string RejectReason { get; set; }
        public string PersonCompanyName { get; set; }
        public string ProjectName { get; set; }

        public bool CarbonCopy { get; set; }
        public Guid? RecipientProjectId { get; set; }
    }

    /// <summary>
    /// Because types declared in a namespace take precedence over names imported by using
    /// directives, Attribute throughout this namespace means this class, not System.Attribute.
    /// </summary>
    public sealed class Attribute
    {
        public string Name { get; set; }
        public AttributeDataType DataType { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// Has no Id and uses SequenceNumber, whereas the draft ItemAttributeInfo has a nullable Id and
    /// TemplateSequenceNumber.
    /// </summary>
    public sealed class ItemAttributeInfo
    {
        public string Name { get; set; }
        public int SequenceNumber { get; set; }
        public string Value { get; set; }
        public AttributeDataType DataType { get; set; }
        public FileSystemAttributeType FileSystemAttributeType { get; set; }
    }

    /// <summary>
    /// Holds both RecipientId and a full Recipient object; nothing here keeps them consistent, and
    /// Recipient is null unless set.
    /// </summary>
    public sealed class ResponseInfo
    {
        public Guid Id { get; set; }
        public string Comment { get; set; }
        public DateTime? CommitedDate { get; set; }
        public DateTime? DueDate { get; set; }
        public ResponseTypeInfo ResponseType { get; set; }
        public Guid RecipientId { get; set; }
        public IncomingRecipientInfo Recipient { get; set; }
        /// <summary>
        /// Both lists start empty, so a response with no reviews or files has empty lists, not
        /// null.
        /// </summary>
        public ICollection<AdditionalReviewsInfo> AdditionalReviews { get; set; } = new List<AdditionalReviewsInfo>();
        public ICollection<ResponseFileInfo> Files { get; set; } = new List<ResponseFileInfo>();
    }

    public sealed class ResponseTypeInfo
    {
        public Guid Id { get; set; }
        public ResponseType Type { get; set; }
        public string Name { get; set; }
    }

    public sealed class ResponseFileInfo
    {
        public Guid Id { get; set; }
        public FileInfo File { get; set; }
    }

    /// <summary>
    /// SequenceNumber gives these options an order; ResponseTypeInfo has no such field.
    /// </summary>
    public sealed class PossibleResponseInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }

        public ResponseType Type { get; set; }
        public int SequenceNumber { get; set; }
    }

    /// <summary>
    /// Both lists start empty, unlike the draft ItemAttributeTemplate, whose PredefinedValues
    /// starts null.
    /// </summary>
    public sealed class PackageItemAttributeTemplateInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public AttributeDataType DataType { get; set; }
        public FileSystemAttributeType FileSystemAttributeType { get; set; }
        public int SequenceNumber { get; set; }
        public bool IsValueRequired { get; set; }
        public ICollection<PredefinedValue> PredefinedValues { get; set; } = new List<PredefinedValue>();
        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();
    }

    /// <summary>
    /// A snapshot of another version of the package, with its own items and a nullable issue date.
    /// </summary>
    public sealed class RelatedVersionedPackageInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public int PackageVersion { get; set; }
        public DateTime? IssuedDate { get; set; }
        public string VersionCode { get; set; }
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
    }

    /// <summary>
    /// Id is non-nullable here, and there is no TemplateFolderId, unlike the draft FolderInfo.
    /// </summary>
    public sealed class FolderInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public PackageFolderType Type { get; set; }
        public Guid? ParentFolderId { get; set; }
        public bool IsDeleted { get; set; }
    }

    /// <summary>
    /// Same shape as the draft ItemInfo minus template, path and external ids. Id is a plain Guid,
    /// and File is this namespace's FileInfo.
    /// </summary>
    public sealed class ItemInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public PackageItemType Type { get; set; }
        public FileInfo File { get; set; }
        public Guid FolderId { get; set; }
        public int RevisionNumber { get; set; }
        public Guid RevisionSetId { get; set; }
        public bool IsDeleted { get; set; }
        public ICollection<ItemAttributeInfo> Attributes { get; set; } = new List<ItemAttributeInfo>();
        public ICollection<ResponseInfo> Responses { get; set; } = new List<ResponseInfo>();
    }

    /// <summary>
    /// Summary of a package forwarded from this one; IssuedDate is nullable, while IssueStatus is
    /// an enum that defaults to zero.
    /// </summary>
    public sealed class ForwardedPackageInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public DateTime? IssuedDate { get; set; }
        public IssueStatus IssueStatus { get; set; }
    }

    /// <summary>
    /// The generic interface argument matches the element type of Recipients, so the package
    /// exposes V2 recipients.
    /// </summary>
    public sealed class IncomingPackageInfoV2 : IIncomingPackageInfo<IncomingRecipientInfoV2>
    {
        public Guid Id { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public bool IsInternal { get; set; }
        public bool IsArchived { get; set; }
        public string ClassificationLabel { get; set; }
        /// <summary>
        /// IssuedDate and ResponseDueDate are plain DateTimes that default to DateTime.MinValue,
        /// while AcknowledgeDueDate is nullable.
        /// </summary>
        public DateTime IssuedDate { get; set; }
        public PersonInfo IssuedBy { get; set; }
        public string PurposeName { get; set; }
        public string Comment { get; set; }
        public FileInfo CoverLetterFile { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public DateTime ResponseDueDate { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }
        /// <summary>
        /// Recall fields: the date is nullable, and RecalledBy is null until set.
        /// </summary>
        public DateTime? RecalledDate { get; set; }
        public string RecallReason { get; set; }
        public PersonInfo RecalledBy { get; set; }
        public int PackageVersion { get; set; }
        /// <summary>
        /// A plain Guid, so a missing related package reads as Guid.Empty, not null.
        /// </summary>
        public Guid RelatedPackageId { get; set; }
        public string VersionCode { get; set; }
        public bool IsConfidential { get; set; }
        /// <summary>
        /// Null when no recipient id is set for the current user.
        /// </summary>
        public Guid? CurrentUserRecipientId { get; set; }
        public IncomingFeedbackStatus CurrentUserAcknowledgeStatus { get; set; }

        public RelatedVersionedPackageItemInfo RelatedVersionedPackageItemInfo { get; set; }

        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();
        public ICollection<IncomingRecipientInfoV2> Recipients { get; set; } = new List<IncomingRecipientInfoV2>();
        public ICollection<FolderInfo> Folders { get; set; } = new List<FolderInfo>();
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
        public ICollection<PossibleResponseInfo> PossibleResponses { get; set; } = new List<PossibleResponseInfo>();
        public ICollection<PackageItemAttributeTemplateInfo> PackageItemAttributeTemplates { get; set; } = new List<PackageItemAttributeTemplateInfo>();
        
        /// <summary>
        /// Both lists start empty.
        /// </summary>
        public ICollection<RelatedVersionedPackageInfo> RelatedVersionedPackages { get; set; } = new List<RelatedVersionedPackageInfo>();
        public ICollection<ForwardedPackageInfo> ForwardedPackages { get; set; } = new List<ForwardedPackageInfo>();
    }

    /// <summary>
    /// Same members as IncomingRecipientInfo except that ProjectParticipantId is nullable and
    /// PersonId is absent.
    /// </summary>
    public sealed class IncomingRecipientInfoV2 : IIncomingRecipientInfo
    {
        public Guid Id { get; set; }
        public Guid? ProjectParticipantId { get; set; }
        public Guid? RecipientUri { get; set; }
        public bool IsAcknowledgeRequired { get; set; }
        public DateTime? AcknowledgedDate { get; set; }
        public bool IsResponseRequired { get; set; }
        public bool IsAdvisoryRecipient { get; set; }
        public bool IsStandartRecipient { get; set; }
        public DateTime? RespondedDate { get; set; }
        public string PersonName { get; set; }
        public string PersonSurname { get; set; }
        public string PersonEmail { get; set; }
        public ProjectParticipantRole? PersonRole { get; set; }
        public string PersonRoleTitle { get; set; }
        public string Comment { get; set; }
        public DateTime? RejectedDate { get; set; }
        public Guid? DelegatedToId { get; set; }
        public bool IsDelegate { get; set; }
        public string RejectReason { get; set; }
        public string PersonCompanyName { get; set; }
        public string ProjectName { get; set; }

        public bool CarbonCopy { get; set; }
        public Guid? RecipientProjectId { get; set; }
    }

    /// <summary>
    /// Plain project summary; IsEnabled is false on a new instance.
    /// </summary>
    public class IncomingProjectInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public bool IsEnabled { get; set; }
        public string BentleyConnectKey { get; set; }
    }
}
