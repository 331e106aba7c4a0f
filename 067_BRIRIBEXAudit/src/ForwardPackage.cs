/*
 * Records a package being forwarded as a new outgoing package. ForwardPackage bundles the new
 * package header with flat lists of its folders, files, items, attribute values and recipients.
 * The lists hold no object references to each other: Item, Folder and Attribute carry Guid fields
 * such as FolderId, ParentId and ItemId instead.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    /// <summary>
    /// No collection is initialized, so each is null unless it is set or present in the JSON.
    /// </summary>
    public class ForwardPackage : IBtsAuditEntity
    {
        public OutgoingPackage NewPackage { get; set; }
        public ICollection<Folder> Folders { get; set; }
        public ICollection<CreatedFile> Files { get; set; }
        public ICollection<Item> Items { get; set; }
        public ICollection<Attribute> Attributes { get; set; }
        public ICollection<OutgoingPackageRecipient> Recipients { get; set; }
    }

    /// <summary>
    /// Holds the new package's header; no member is initialized, and the nullable due dates, day
    /// counts and ids may be absent.
    /// </summary>
    public class OutgoingPackage
    {
        public Guid Id { get; set; }
        public Guid ProjectId { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public string Comment { get; set; }
        public string ClassificationLabel { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastModifiedDate { get; set; }
        public Guid LastModifiedById { get; set; }
        public Guid CreatedById { get; set; }
        public DateTime? IssueDueDate { get; set; }
        public int? IssueDueReminderDaysCount { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public Model.Enum.ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public Model.Enum.ActiveDueDateType? ResponseDueActiveType { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }
        public Guid? FileId { get; set; }
        public Guid? ResponsesFileId { get; set; }
        public Guid? CoverLetterFileId { get; set; }
        public Guid? CoverLetterTemplateId { get; set; }
        public Model.Enum.IssueStatus IssueStatus { get; set; }
        public Model.Enum.PackageType Type { get; set; }
        public Guid? ForwardedFromPackageId { get; set; }
        public DateTime IssuedDate { get; set; }
    }

    public class Item
    {
        public Guid Id { get; set; }
        public Guid FolderId { get; set; }
        public Guid FileId { get; set; }
        /// <summary>
        /// Nullable, unlike FileId, so an item may have no origin file.
        /// </summary>
        public Guid? OriginFileId { get; set; }
        public string Name { get; set; }
        public Model.Enum.PackageItemType Type { get; set; }
        public string ExternalId { get; set; }
    }

    public class Folder
    {
        public Guid Id { get; set; }
        public Guid? ParentId { get; set; }
        public string Name { get; set; }
        public Model.Enum.PackageFolderType Type { get; set; }
    }

    /// <summary>
    /// Inside BRIRIBEX.Audit this name resolves to this class, not System.Attribute, because types
    /// in the enclosing namespace take precedence over the using System directive.
    /// </summary>
    public class Attribute
    {
        public Guid Id { get; set; }
        public Guid ItemId { get; set; }
        public Guid TemplId { get; set; }
        public string Val { get; set; }
    }

}
