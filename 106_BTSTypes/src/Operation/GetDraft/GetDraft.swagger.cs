/*
 * Describes a draft package and everything attached to it: the distribution-matrix row, cover
 * letter, participants, recipients, folders, items with attributes and responses, and attribute
 * templates. None of these types carries JSON attributes, so a serializer maps them by member
 * name. Collections that start as empty lists stay non-null unless replaced, while the others may
 * be null. DistributionMatrixRow is the one type with behavior: it parses its raw Data string on
 * demand into a cached DxMRowData.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;

namespace BTSTypes.Operation.GetDraft
{
    /// <summary>
    /// Root of the draft graph. Items refer to their folder through FolderId, a Guid of the same
    /// kind as FolderInfo.Id.
    /// </summary>
    public class DraftInfo
    {
        public System.Guid Id { get; set; }

        public string Code { get; set; }

        public string Name { get; set; }

        public bool IsArchived { get; set; }

        /// <summary>
        /// May be null; call GetParsedData on it to get the decoded row.
        /// </summary>
        public DistributionMatrixRow DxMatrixRow { get; set; }

        public string ClassificationLabel { get; set; }

        public BRIRIBEX.Model.Enum.IssueStatus IssueStatus { get; set; }

        public string PurposeName { get; set; }

        public string Comment { get; set; }

        public CoverLetterTemplate CoverLetterTemplate { get; set; }

        public System.Nullable<System.DateTime> IssueDueDate { get; set; }

        /// <summary>
        /// Attribute here means the sealed class in this namespace. It takes precedence over
        /// System.Attribute, which the using System directive also brings into scope.
        /// </summary>
        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();

        public System.DateTime CreatedDate { get; set; }

        public ParticipantInfo CreatedBy { get; set; }

        public System.DateTime LastModifiedDate { get; set; }

        public ParticipantInfo LastModifiedBy { get; set; }

        /// <summary>
        /// This resolves to the OutgoingRecipientInfo in this namespace, not the BTSTypes.Objects
        /// type of the same name, since no using directive imports that namespace here.
        /// </summary>
        public ICollection<OutgoingRecipientInfo> Recipients { get; set; } = new List<OutgoingRecipientInfo>();

        /// <summary>
        /// The acknowledgement settings are a flag, fixed date, days after issue, active type and
        /// reminder days. The response group below has the same five parts.
        /// </summary>
        public bool IsAcknowledgeRequired { get; set; }

        public System.Nullable<System.DateTime> AcknowledgeDueDate { get; set; }

        public System.Nullable<int> AcknowledgeDueDaysAfterIssue { get; set; }

        public System.Nullable<BRIRIBEX.Model.Enum.ActiveDueDateType> AcknowledgeDueActiveType { get; set; }

        public System.Nullable<int> AcknowledgeDueReminderDaysCount { get; set; }

        public bool IsResponseRequired { get; set; }

        public System.Nullable<System.DateTime> ResponseDueDate { get; set; }

        public System.Nullable<int> ResponseDueDaysAfterIssue { get; set; }

        public System.Nullable<BRIRIBEX.Model.Enum.ActiveDueDateType> ResponseDueActiveType { get; set; }

        public System.Nullable<int> ResponseDueReminderDaysCount { get; set; }

        public System.Nullable<int> IssueDueReminderDaysCount { get; set; }

        public ParticipantInfo SentForReviewBy { get; set; }

        public ParticipantInfo SentForReviewTo { get; set; }

        public BRIRIBEX.Model.Enum.ReviewState ReviewState { get; set; }

        public string ReviewComment { get; set; }

        public ICollection<FolderInfo> Folders { get; set; } = new List<FolderInfo>();

        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();

        public ICollection<PackageItemAttributeTemplateInfo> PackageItemAttributeTemplates { get; set; } = new List<PackageItemAttributeTemplateInfo>();

        public PurposeTemplate PurposeTemplate { get; set; }
        public int PackageVersion { get; set; }

        public bool IsConfidential { get; set; }
    }

    public sealed class CoverLetterTemplate
    {
        public System.Guid Id { get; set; }

        public string Description { get; set; }

        public bool IsDefault { get; set; }

        /// <summary>
        /// FileInfo here is the type in this namespace, which hides System.IO.FileInfo even though
        /// using System.IO is present.
        /// </summary>
        public FileInfo File { get; set; }
    }

    /// <summary>
    /// A participant id plus person details in UserInfo, which may be null.
    /// </summary>
    public sealed class ParticipantInfo
    {
        public System.Guid Id { get; set; }

        public PersonInfo UserInfo { get; set; }
    }

    public sealed class PersonInfo
    {
        public string PersonName { get; set; }

        public string PersonSurname { get; set; }

        public string PersonUri { get; set; }

        public string PersonEmail { get; set; }

        public string PersonRoleTitle { get; set; }

        public BRIRIBEX.Model.Enum.ProjectParticipantRole PersonRole { get; set; }

        public bool IsInternal { get; set; }
    }

    /// <summary>
    /// File metadata; Type is nullable, so a file may carry no file type.
    /// </summary>
    public sealed class FileInfo
    {
        public System.Guid Id { get; set; }

        public string Name { get; set; }

        public BRIRIBEX.Model.Enum.FileType? Type { get; set; }

        public string Url { get; set; }

        public string ThumbnailUrl { get; set; }

        public long Size { get; set; }

        public BRIRIBEX.Model.Enum.FileSourceType SourceType { get; set; }

        /// <summary>
        /// No initializer, so Bindings is null until set.
        /// </summary>
        public ICollection<FileBindingInfo> Bindings { get; set; }
    }

    public sealed class FileBindingInfo
    {
        public System.Guid Id { get; set; }

        public BRIRIBEX.Model.Enum.FileSourceType BindingType { get; set; }

        public string BindingUrl { get; set; }

        private bool IsSource { get; set; }

        public int Revision { get; set; }
    }

    /// <summary>
    /// Recipient record for a draft: acknowledge and respond flags with their dates, person
    /// details, rejection data and link-invite state.
    /// </summary>
    public sealed class OutgoingRecipientInfo
    {
        public System.Guid Id { get; set; }

        public bool IsAcknowledgeRequired { get; set; }

        /// <summary>
        /// Nullable and null until set; RespondedDate and RejectedDate behave the same way.
        /// </summary>
        public System.Nullable<System.DateTime> AcknowledgedDate { get; set; }

        public bool IsResponseRequired { get; set; }

        public System.Nullable<System.DateTime> RespondedDate { get; set; }

        public string PersonUri { get; set; }

        public string PersonName { get; set; }

        public string PersonSurname { get; set; }

        public string PersonEmail { get; set; }

        public System.Nullable<BRIRIBEX.Model.Enum.ProjectParticipantRole> PersonRole { get; set; }

        public string PersonRoleTitle { get; set; }

        public string Comment { get; set; }

        public System.Nullable<System.DateTime> RejectedDate { get; set; }

        public string RejectReason { get; set; }

        public string PersonCompanyName { get; set; }

        public string ProjectName { get; set; }

        public BRIRIBEX.Model.Enum.ProjectLinkStatus LinkInviteStatus { get; set; }

        public bool FromDxM { get; set; }

        public System.Nullable<System.Guid> LinkInviteId { get; set; }

        public System.Nullable<System.Guid> ProjectLinkId { get; set; }
    }

    /// <summary>
    /// Links a draft to a distribution-matrix row. Data holds raw JSON, and GetParsedData turns it
    /// into a DxMRowData once and reuses the result.
    /// </summary>
    public sealed class DistributionMatrixRow
    {
        /// <summary>
        /// Cache for GetParsedData. Because it is private, a default JSON serializer neither writes
        /// nor reads it.
        /// </summary>
        private BTSTypes.Objects.DxMRowData m_parsedData;

        public string RowName { get; set; }

        public DistributionMatrix Matrix { get; set; }

        public System.Guid Id { get; set; }

        public string PurposeName { get; set; }

        /// <summary>
        /// Raw JSON text for a DxMRowData; null or empty text is allowed and yields an empty row.
        /// </summary>
        public string Data { get; set; }

        /// <summary>
        /// Returns the cached result if there is one. Otherwise it deserializes Data when Data is
        /// non-empty, and falls back to a new DxMRowData with empty lists when Data is null, empty
        /// or the JSON literal null. Malformed JSON throws from DeserializeObject and leaves the
        /// cache unset, so the next call parses again. Once a result is cached, later changes to
        /// Data are not seen.
        /// </summary>
        public BTSTypes.Objects.DxMRowData GetParsedData()
        {
            if (m_parsedData == null)
            {
                if (!string.IsNullOrEmpty(Data))
                {
                    m_parsedData = Newtonsoft.Json.JsonConvert.DeserializeObject<BTSTypes.Objects.DxMRowData>(Data);
                }

                // DeserializeObject returns null for the text "null", so this check covers that
                // case as well as empty Data.
                if (m_parsedData == null)
                    m_parsedData = new BTSTypes.Objects.DxMRowData();
            }

            return m_parsedData;
        }
    }

    public sealed class DistributionMatrix
    {
        public System.Guid Id { get; set; }

        public FileInfo File { get; set; }
    }

    /// <summary>
    /// A folder entry. ParentFolderId is a nullable Guid, and because IsDeleted is only a flag,
    /// deleted folders can still appear in lists.
    /// </summary>
    public sealed class FolderInfo
    {
        public System.Guid Id { get; set; }

        public string Name { get; set; }

        public BRIRIBEX.Model.Enum.PackageFolderType Type { get; set; }

        public System.Nullable<System.Guid> ParentFolderId { get; set; }

        public bool IsDeleted { get; set; }
    }

    public sealed class ItemInfo
    {
        public System.Guid Id { get; set; }

        public System.Nullable<System.Guid> TemplateItemId { get; set; }

        public string Name { get; set; }

        public BRIRIBEX.Model.Enum.PackageItemType Type { get; set; }

        public FileInfo File { get; set; }

        public System.Guid FolderId { get; set; }

        /// <summary>
        /// Starts empty, unlike Responses below, which is null until set.
        /// </summary>
        public ICollection<ItemAttributeInfo> Attributes { get; set; } = new List<ItemAttributeInfo>();

        public string ExternalId { get; set; }

        public int OriginFileRevision { get; set; }

        public ICollection<ResponseInfo> Responses { get; set; }

        public System.Guid RevisionSetId { get; set; }

        public int RevisionNumber { get; set; }

        public bool IsDeleted { get; set; }
    }

    /// <summary>
    /// One attribute value on an item. It refers to a template through
    /// PackageItemAttributeTemplateId, a Guid of the same kind as
    /// PackageItemAttributeTemplateInfo.Id.
    /// </summary>
    public sealed class ItemAttributeInfo
    {
        public System.Guid Id { get; set; }

        /// <summary>
        /// Kept as text whatever the template's DataType is.
        /// </summary>
        public string Value { get; set; }

        public int TemplateSequenceNumber { get; set; }

        public System.Guid PackageItemAttributeTemplateId { get; set; }
    }

    /// <summary>
    /// A response to an item. ItemId and RecipientId are Guids, and CommitedDate is nullable.
    /// </summary>
    public sealed class ResponseInfo
    {
        public System.Guid Id { get; set; }

        public System.Guid ItemId { get; set; }

        public ResponseTypeInfo ResponseType { get; set; }

        public System.Guid RecipientId { get; set; }

        // Read by 104 (Bentley.Deliverables.Gateway) for the responses to a draft's items.
        public string Comment { get; set; }

        public System.DateTime? CommitedDate { get; set; }

        public ICollection<ResponseFileInfo> Files { get; set; }
    }

    public sealed class ResponseFileInfo
    {
        public System.Guid Id { get; set; }

        public FileInfo File { get; set; }
    }

    public sealed class ResponseTypeInfo
    {
        public System.Guid Id { get; set; }

        public string Name { get; set; }

        public int SequenceNumber { get; set; }

        public BRIRIBEX.Model.Enum.ResponseType Type { get; set; }
    }

    public sealed class PackageItemAttributeTemplateInfo
    {
        public System.Guid Id { get; set; }

        public string Name { get; set; }

        public BRIRIBEX.Model.Enum.AttributeDataType DataType { get; set; }

        public BRIRIBEX.Model.Enum.FileSystemAttributeType FileSystemAttributeType { get; set; }

        public int SequenceNumber { get; set; }

        public bool IsValueRequired { get; set; }

        public bool IsMultiValue { get; set; }

        /// <summary>
        /// Neither list has an initializer, so both may be null.
        /// </summary>
        public ICollection<PredefinedValue> PredefinedValues { get; set; }

        public ICollection<Attribute> Attributes { get; set; }
    }

    /// <summary>
    /// A name, data type and text value; used by both DraftInfo.Attributes and
    /// PackageItemAttributeTemplateInfo.Attributes.
    /// </summary>
    public sealed class Attribute
    {
        public string Name { get; set; }
        public BRIRIBEX.Model.Enum.AttributeDataType DataType { get; set; }

        public string Value { get; set; }
    }

    public sealed class PurposeTemplate
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// A leaner DraftProjectInfo than BTSTypes.Objects.DraftProjectInfo: it has the same identity
    /// fields but no PackageSubtypes.
    /// </summary>
    public class DraftProjectInfo
    {
        public System.Guid Id { get; set; }

        public string Name { get; set; }

        public string Code { get; set; }

        public bool IsEnabled { get; set; }

        public string BentleyConnectKey { get; set; }
    }
}
