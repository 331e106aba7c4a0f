/*
 * Describes an outgoing RFI package as a data shape for WSGSharp. Plain properties hold dates,
 * statuses, comments and due-date settings. Properties tagged with RelatedClass link to the
 * project, to project participants, and to arrays of attributes, templatable properties,
 * templates, recipients and questions. Each RelatedClass attribute gives a relationship name, the
 * class at the other end and a Direction: the single links use ToClass and the array links use
 * FromClass. Name, Comment, Code and ClassificationLabel come from Package. The type holds no
 * logic, so any rule between its fields is kept outside it.
 */
using WSGSharp;
using System;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OutgoingRFI : Package
    {
        /// <summary>
        /// OutgoingRFIClass.Create and CreateRequest fill this with a stub Project that carries
        /// only its Id.
        /// </summary>
        [RelatedClass("Proj_OutRfis", "Proj", WSGSharp.Direction.ToClass)]
        public Project Project { get; set; }

        public DateTime CreatedDate { get; set; }

        public DateTime LastModifiedDate { get; set; }

        [RelatedClass("ProjPart_OutRfis_LastModifiedBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant LastModifiedBy { get; set; }

        [RelatedClass("ProjPart_OutRfis_CreatedBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant CreatedBy { get; set; }

        /// <summary>
        /// The review, issue and recall dates are nullable, unlike CreatedDate and
        /// LastModifiedDate, so each can be left unset.
        /// </summary>
        public DateTime? SentForReviewDate { get; set; }

        [RelatedClass("ProjPart_OutRfis_Sent4RevBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant SentForReviewBy { get; set; }

        [RelatedClass("ProjPart_OutRfis_Sent4RevTo", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant SentForReviewTo { get; set; }

        public DateTime? IssuedDate { get; set; }

        [RelatedClass("ProjPart_OutRfis_IssBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant IssuedBy { get; set; }

        public DateTime? RecalledDate { get; set; }

        public string RecallReason { get; set; }

        [RelatedClass("ProjPart_OutRfis_RecBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant RecalledBy { get; set; }

        /// <summary>
        /// Acknowledge and response due settings come as two parallel sets of four: a date, a day
        /// count after issue, an ActiveDueDateType and a reminder day count, all nullable.
        /// </summary>
        public DateTime? AcknowledgeDueDate { get; set; }

        public int? AcknowledgeDueDaysAfterIssue { get; set; }

        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }

        public int? AcknowledgeDueReminderDaysCount { get; set; }

        public DateTime? ResponseDueDate { get; set; }

        public int? ResponseDueDaysAfterIssue { get; set; }

        public ActiveDueDateType? ResponseDueActiveType { get; set; }

        public int? ResponseDueReminderDaysCount { get; set; }

        [RelatedClass("OutRFI_Attrs", "Attr", WSGSharp.Direction.FromClass)]
        public OutgoingPackageAttribute[] Attributes { get; set; }

        [RelatedClass("OutRFI_TmplProps", "PckgItemAttr", WSGSharp.Direction.FromClass)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }

        [RelatedClass("OutRFI_PropTmpls", "PckgItemAttrTmpl", WSGSharp.Direction.FromClass)]
        public OutgoingPackageItemAttributeTemplate[] TemplatablePropertyTemplates { get; set; }

        [RelatedClass("OutRFI_OPRecips", "OPRecip", WSGSharp.Direction.FromClass)]
        public OutgoingPackageRecipient[] Recipients { get; set; }

        /// <summary>
        /// Uses the same relationship name as the RFI property on OutgoingRFIQuestion, seen here
        /// from the other end with FromClass.
        /// </summary>
        [RelatedClass("OutRFI_OutRFIQstns", "OutRFIQstn", WSGSharp.Direction.FromClass)]
        public OutgoingRFIQuestion[] Questions { get; set; }

        public IssueStatus IssueStatus { get; set; }

        public ReviewState ReviewState { get; set; }

        public string SentForReviewComment { get; set; }

        public string ReviewComment { get; set; }

        public bool IsArchived { get; set; }

        public bool NotifyIssuer { get; set; }

        /// <summary>
        /// Held as a plain nullable Guid, not as a RelatedClass link.
        /// </summary>
        public Guid? ForwardedFromIncomingRfiId { get; set; }
    }
}
