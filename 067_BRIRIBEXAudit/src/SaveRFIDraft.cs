/*
 * Audit record of one save of an RFI draft: the RFI draft package, questions created, updated and
 * deleted, created files, question attachments, recipient edits and the template used. The
 * constructor starts six lists empty; QuestionsDeleted, AttachementsDeleted and RecipientsDeleted
 * start null, so a reader must check them before use.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class SaveRFIDraft : ICalraLiaEntity
    {
        public SaveRFIDraft()
        {
            FilesCreated = new List<CreatedFile>();
            QuestionsCreated = new List<Question>();
            QuestionsUpdated = new List<Question>();
            AttachementsCreated = new List<Attachement>();
            RecipientsUpdated = new List<OutgoingPackageRecipient>();
            RecipientsCreated = new List<OutgoingPackageRecipient>();
        }

        public OutgoingPackageRFIDraft Package { get; set; }

        public ICollection<Question> QuestionsCreated { get; set; }
        public ICollection<Question> QuestionsUpdated { get; set; }
        public ICollection<Guid> QuestionsDeleted { get; set; }
        public ICollection<CreatedFile> FilesCreated { get; set; }

        public ICollection<Attachement> AttachementsCreated { get; set; }
        public ICollection<Guid> AttachementsDeleted { get; set; }

        public ICollection<OutgoingPackageRecipient> RecipientsCreated { get; set; }
        public ICollection<OutgoingPackageRecipient> RecipientsUpdated { get; set; }
        public ICollection<Guid> RecipientsDeleted { get; set; }

        public class Question
        {
            public Guid Id { get; set; }
            public string Text { get; set; }
            public string FoundBy { get; set; }
            public DateTime? FoundDate { get; set; }
            public Model.Enum.PackageQuestionPriority Priority { get; set; }
        }

        /// <summary>
        /// QuestionId is the only link from an attachment to a question; no object reference joins
        /// them.
        /// </summary>
        public class Attachement
        {
            public Guid Id { get; set; }
            public Guid QuestionId { get; set; }
            public Guid FileId { get; set; }
            public string Name { get; set; }
        }

        /// <summary>
        /// Shares SaveDraft's UsedTemplateType, so its numeric values match those in the other
        /// draft records.
        /// </summary>
        public SaveDraft.UsedTemplateType TemplateType { get; set; }
        public Guid? TemplateId { get; set; }
        public string TemplateSubject { get; set; }
        public string TemplateCode { get; set; }
    }
}
