/*
 * Defines the information returned for an incoming package: two interfaces hold the read-only
 * members shared by both versions of a package and its recipients, and `IncomingPackageInfo` is
 * the settable form used for one version. The interface is generic in its recipient type, so each
 * implementation can expose its own recipient class while code written against the interface still
 * reads `Id`, `Code`, `Name` and the recipients. Every collection on `IncomingPackageInfo` starts
 * as an empty list, so a freshly built instance can be added to without null checks.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;

namespace BTSTypes.Operation.GetIncomingPackage
{
    /// <summary>
    /// What the two versions of an incoming package's information share.
    /// </summary>
    public interface IIncomingPackageInfo<TRecipient> where TRecipient : IIncomingRecipientInfo
    {
        Guid Id { get; }
        string Code { get; }
        string Name { get; }
        /// <summary>
        /// Typed by `TRecipient` rather than by the interface, so an implementation keeps its
        /// concrete recipient class. `IncomingPackageInfo` binds it to `IncomingRecipientInfo`.
        /// </summary>
        ICollection<TRecipient> Recipients { get; }
    }

    /// <summary>
    /// What the two versions of an incoming package recipient's information share.
    /// </summary>
    public interface IIncomingRecipientInfo
    {
        Guid Id { get; }
        /// <summary>
        /// A nullable `Guid`, so a recipient may carry no value here.
        /// </summary>
        Guid? RecipientUri { get; }
        bool IsAcknowledgeRequired { get; }
        /// <summary>
        /// Paired with `IsAcknowledgeRequired`. The date is nullable and may be null for a
        /// recipient, just as `RespondedDate` may be alongside `IsResponseRequired`.
        /// </summary>
        DateTime? AcknowledgedDate { get; }
        bool IsResponseRequired { get; }
        bool IsAdvisoryRecipient { get; }
        bool IsStandartRecipient { get; }
        DateTime? RespondedDate { get; }
    }

    /// <summary>
    /// The items of the package versions that this package is a version of.
    /// </summary>
    public sealed class RelatedVersionedPackageItemInfo
    {
        /// <summary>
        /// Has no initializer, unlike the collections of `IncomingPackageInfo`, so it is null until
        /// assigned.
        /// </summary>
        public ICollection<ItemInfo> RelatedVersionedPackageItems { get; set; }
    }

    /// <summary>
    /// The information of an incoming package (GetIncomingPackage operation).
    /// </summary>
    public sealed class IncomingPackageInfo : IIncomingPackageInfo<IncomingRecipientInfo>
    {
        public Guid Id { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public bool IsInternal { get; set; }
        public bool IsArchived { get; set; }
        public string ClassificationLabel { get; set; }
        /// <summary>
        /// Not nullable, unlike `AcknowledgeDueDate` and `RecalledDate`. If never set, it holds
        /// `DateTime.MinValue`, as `ResponseDueDate` does.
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
        public DateTime? RecalledDate { get; set; }
        public string RecallReason { get; set; }
        public PersonInfo RecalledBy { get; set; }
        public int PackageVersion { get; set; }
        public string VersionCode { get; set; }
        public bool IsConfidential { get; set; }
        /// <summary>
        /// An enum property, so it holds the enum's zero value until it is assigned.
        /// </summary>
        public IncomingFeedbackStatus CurrentUserAcknowledgeStatus { get; set; }

        /// <summary>
        /// Each collection starts as a new empty `List`. The public setter can still replace it
        /// with null or with another collection.
        /// </summary>
        public ICollection<Attribute> Attributes { get; set; } = new List<Attribute>();
        /// <summary>
        /// Implements the interface's read-only `Recipients` with the concrete element type. The
        /// setter is an extra that the interface does not expose.
        /// </summary>
        public ICollection<IncomingRecipientInfo> Recipients { get; set; } = new List<IncomingRecipientInfo>();
        public ICollection<FolderInfo> Folders { get; set; } = new List<FolderInfo>();
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
        public ICollection<PossibleResponseInfo> PossibleResponses { get; set; } = new List<PossibleResponseInfo>();
        public ICollection<PackageItemAttributeTemplateInfo> PackageItemAttributeTemplates { get; set; } = new List<PackageItemAttributeTemplateInfo>();
        public ICollection<RelatedVersionedPackageInfo> RelatedVersionedPackages { get; set; } = new List<RelatedVersionedPackageInfo>();
        public ICollection<ForwardedPackageInfo> ForwardedPackages { get; set; } = new List<ForwardedPackageInfo>();
    }
}
