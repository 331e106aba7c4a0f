/*
 * A flat, settable data object for one issued outgoing package and version. Issuing, recall and
 * due-date fields are nullable, so a package that has not reached a stage simply leaves them null.
 * Collections start as empty lists.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes.Operation.GetDraft;

namespace BTSTypes.Operation.GetOutgoingPackage
{
    /// <summary>
    /// The information of an issued outgoing package (GetOutgoingPackage operation): the draft's information
    /// (its parts are those of <see cref="GetDraft"/>) with what issuing, recalling and versions add.
    /// </summary>
    public sealed class OutgoingPackageInfo
    {
        public Guid Id { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public string Comment { get; set; }
        public string ClassificationLabel { get; set; }
        public IssueStatus IssueStatus { get; set; }
        public string PurposeName { get; set; }
        public bool IsAcknowledgeRequired { get; set; }
        public bool IsResponseRequired { get; set; }
        public bool IsConfidential { get; set; }
        public DistributionMatrixRow DxMatrixRow { get; set; }
        public Guid? CoverLetterTemplateId { get; set; }
        public FileInfo CoverLetterFile { get; set; }
        public FileInfo ResponsesFile { get; set; }

        /// <summary>
        /// Unlike the incoming info's `IssuedDate`, the issue fields here are nullable, so they can
        /// stay null where no issue has been recorded.
        /// </summary>
        public DateTime? IssueDueDate { get; set; }
        public int? IssueDueReminderDaysCount { get; set; }
        public DateTime? IssuedDate { get; set; }
        public PersonInfo IssuedBy { get; set; }
        public DateTime? RecalledDate { get; set; }
        public string RecallReason { get; set; }
        public PersonInfo RecalledBy { get; set; }

        /// <summary>
        /// Each due kind (acknowledge and response) carries a date, a days-after-issue count, an
        /// `ActiveDueDateType` and a reminder count. All of these are nullable, so any of them may
        /// be absent.
        /// </summary>
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? ResponseDueActiveType { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }

        public int PackageVersion { get; set; }
        public string VersionCode { get; set; }

        /// <summary>
        /// Collections start empty. Code that reads them after deserialization or a setter call
        /// cannot rely on this.
        /// </summary>
        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();
        public ICollection<OutgoingRecipientInfo> Recipients { get; set; } = new List<OutgoingRecipientInfo>();
        public ICollection<FolderInfo> Folders { get; set; } = new List<FolderInfo>();
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
        /// <summary>
        /// The element type is `ResponseTypeInfo`, whereas the incoming info uses
        /// `PossibleResponseInfo`, so the two `PossibleResponses` collections are not
        /// interchangeable.
        /// </summary>
        public ICollection<ResponseTypeInfo> PossibleResponses { get; set; } = new List<ResponseTypeInfo>();
        public ICollection<PackageItemAttributeTemplateInfo> PackageItemAttributeTemplates { get; set; } = new List<PackageItemAttributeTemplateInfo>();
        public ICollection<RelatedVersionedPackageInfo> RelatedVersionedPackages { get; set; } = new List<RelatedVersionedPackageInfo>();
    }
}
