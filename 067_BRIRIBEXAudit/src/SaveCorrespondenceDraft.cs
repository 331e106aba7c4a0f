/*
 * Audit record of one save of a correspondence draft: the draft package, attachments created and
 * deleted, recipients created, updated and deleted, and the template used. The constructor starts
 * all five collections empty, so a save with no changes serializes empty lists, while Package
 * starts null. Deletions carry only ids; creations carry full objects.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class SaveCorrespondenceDraft : ICalraLiaEntity
    {
        public SaveCorrespondenceDraft()
        {
            RecipientsUpdated = new List<OutgoingPackageRecipient>();
            RecipientsCreated = new List<OutgoingPackageRecipient>();
            RecipientsDeleted = new List<Guid>();
            AttachmentsCreated = new List<Attachment>();
            AttachmentsDeleted = new List<Guid>();
        }

        public OutgoingPackageDraft Package { get; set; }

        public ICollection<Attachment> AttachmentsCreated { get; set; }
        public ICollection<Guid> AttachmentsDeleted { get; set; }

        public ICollection<OutgoingPackageRecipient> RecipientsCreated { get; set; }
        public ICollection<OutgoingPackageRecipient> RecipientsUpdated { get; set; }
        public ICollection<Guid> RecipientsDeleted { get; set; }

        public class Attachment
        {
            public Guid Id { get; set; }
            public Guid FileId { get; set; }
            public string Name { get; set; }
        }

        /// <summary>
        /// Uses SaveDraft's enum, so adding a member there changes the values this record can hold.
        /// </summary>
        public SaveDraft.UsedTemplateType TemplateType { get; set; }
        public Guid? TemplateId { get; set; }
        public string TemplateSubject { get; set; }
        public string TemplateCode { get; set; }
    }
}
