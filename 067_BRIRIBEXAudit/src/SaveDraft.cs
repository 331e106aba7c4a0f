/*
 * Audit record of one save of a package draft, listing the draft itself and each change in that
 * save: folders created, renamed and deleted, files and items created, items moved and deleted,
 * versioned item changes, attribute values and recipient edits. Deletions carry only ids;
 * creations carry full objects. SaveCorrespondenceDraft and SaveRFIDraft reuse its
 * UsedTemplateType enum.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

namespace BRIRIBEX.Audit
{
    public class SaveDraft : ICalraLiaEntity
    {
        /// <summary>
        /// Seven lists with private setters are assigned only here; ItemsDeleted, ItemsMoved and
        /// RecipientsDeleted are public and also start empty, while FoldersDeleted,
        /// AttributesDeleted and FoldersRenamed start null, so readers must check those for null.
        /// </summary>
        public SaveDraft()
        {
            FoldersCreated = new List<CreatedFolder>();
            FilesCreated = new List<CreatedFile>();
            ItemsCreated = new List<CreatedItem>();
            ItemsDeleted = new List<Guid>();
            ItemsMoved = new List<MovedItem>();
            VersionedItemChanges = new List<VersionedItemChange>();
            Attributes = new List<Attribute>();
            RecipientsUpdated = new List<OutgoingPackageRecipient>();
            RecipientsCreated = new List<OutgoingPackageRecipient>();
            RecipientsDeleted = new List<Guid>();
        }

        /// <summary>
        /// Newtonsoft omits Package from the JSON when it is null, so a save record can list
        /// changes without the draft.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public OutgoingPackageDraft Package { get; set; }

        public ICollection<Guid> FoldersDeleted { get; set; }
        public ICollection<Guid> ItemsDeleted { get; set; }
        public ICollection<Guid> AttributesDeleted { get; set; }
        public ICollection<Guid> RecipientsDeleted { get; set; }

        public ICollection<RenamedFolder> FoldersRenamed { get; set; }
        public ICollection<MovedItem> ItemsMoved { get; set; }

        public ICollection<CreatedFolder> FoldersCreated { get; private set; }

        public ICollection<CreatedFile> FilesCreated { get; private set; }
        public ICollection<CreatedItem> ItemsCreated { get; private set; }

        public ICollection<VersionedItemChange> VersionedItemChanges { get; private set; }

        public ICollection<Attribute> Attributes { get; private set; }

        public ICollection<OutgoingPackageRecipient> RecipientsCreated { get; private set; }
        public ICollection<OutgoingPackageRecipient> RecipientsUpdated { get; private set; }

        public UsedTemplateType TemplateType { get; set; }
        public Guid? TemplateId { get; set; }
        public string TemplateSubject { get; set; }
        public string TemplateCode { get; set; }

        /// <summary>
        /// Works only while RecipientsDeleted holds a List&lt;Guid&gt;, as the constructor sets it;
        /// a null value comes back as null, and any other collection type makes the cast throw
        /// InvalidCastException.
        /// </summary>
        public List<Guid> RecipientsDeletedList()
        {
            return (List<Guid>)RecipientsDeleted;
        }

        public class RenamedFolder
        {
            public Guid Id { get; set; }
            public string Name { get; set; }
        }

        public class MovedItem
        {
            public Guid Id { get; set; }
            public Guid FolderId { get; set; }
            public PackageItemType? Type { get; set; }
        }

        public class CreatedFolder
        {
            public Guid Id { get; set; }
            public Guid? ParentId { get; set; }
            public string Name { get; set; }
            public PackageFolderType Type { get; set; }
        }

        public class CreatedItem
        {
            public Guid Id { get; set; }
            public Guid FolderId { get; set; }
            public Guid FileId { get; set; }
            public Guid? OriginFileId { get; set; }
            public string Name { get; set; }
            public PackageItemType Type { get; set; }
            public string ExternalId { get; set; }
            public Guid RevisionSetId { get; set; }
            public int RevisionNumber { get; set; }
        }

        /// <summary>
        /// Inherits every CreatedItem field and adds the item's location and the action taken on
        /// it.
        /// </summary>
        public class VersionedItemChange : CreatedItem
        {
            public VersionedItemPackageLocation Location { get; set; }
            public VersionedItemAction Action { get; set; }
        }

        public class Attribute
        {
            public Guid Id { get; set; }
            public Guid ItemId { get; set; }
            public Guid TemplId { get; set; }
            public string Val { get; set; }
            public string Name { get; set; }
        }

        /// <summary>
        /// Members take implicit values 0 to 4 in declaration order, so NoTemplate is 0 and
        /// NewVersion is 4; inserting a member before the end shifts the numeric value of every
        /// later member.
        /// </summary>
        public enum UsedTemplateType
        {
            NoTemplate,
            ForwardIncoming,
            CopyIncoming,
            CopyOutgoing,
            NewVersion,
        }

        /// <summary>
        /// Values are explicit, so each member keeps its number even if members are reordered, and
        /// Added stays 4.
        /// </summary>
        public enum VersionedItemAction
        {
            None = 0,
            NewVersion = 1,
            Remove = 2,
            Restore = 3,

            // Names that 104 (Bentley.Deliverables.Gateway) uses.
            Added = 4
        }
        public enum VersionedItemPackageLocation
        {
            None = 0,
            Current = 1,
            Previous = 2
        }
    }
}
