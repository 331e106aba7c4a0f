/*
 * Extends Package with the data of an outgoing correspondence: creation and modification stamps, a
 * review cycle, issue and recall details, and acknowledgement and response deadlines. People
 * involved are ProjectParticipant relationships, each on its own named relationship. Recipients
 * and files come as arrays whose relationship names match the Correspondence property on
 * OutgoingCorrespondenceRecipient and OutgoingCorrespondenceFile. The wrapper derives from Class
 * rather than GetClass.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingCorrespondence : Package
    {
        /// <summary>
        /// RelatedPackageId is a plain Guid with no RelatedClass attribute, so it is not declared
        /// as a relationship.
        /// </summary>
        public Guid RelatedPackageId { get; set; }
        public string SubtypeName { get; set; }
        /// <summary>
        /// CreatedDate and LastModifiedDate are non-nullable, so unset values read as
        /// DateTime.MinValue. The workflow dates below are nullable.
        /// </summary>
        public DateTime CreatedDate { get; set; }
        public DateTime LastModifiedDate { get; set; }
        public int PackageVersion { get; set; }
        public DateTime? SentForReviewDate { get; set; }
        public DateTime? IssuedDate { get; set; }
        public DateTime? RecalledDate { get; set; }
        public string RecallReason { get; set; }
        /// <summary>
        /// Acknowledgement and response deadlines use the same four fields: an optional date, a
        /// days-after-issue count, an ActiveDueDateType and a reminder day count. This entity does
        /// not derive any of them from another.
        /// </summary>
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? ResponseDueActiveType { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }
        public IssueStatus IssueStatus { get; set; }
        public ReviewState ReviewState { get; set; }
        public string SentForReviewComment { get; set; }
        public string ReviewComment { get; set; }
        public bool IsArchived { get; set; }
        public bool NotifyIssuer { get; set; }
        [RelatedClass("Proj_OutCorrs", "Proj", Direction.One)]
        public Project Project { get; set; }
        /// <summary>
        /// Six ProjectParticipant properties all target ProjParticipant and are told apart only by
        /// their relationship names, so swapping two names would swap the roles.
        /// </summary>
        [RelatedClass("ProjPart_OutCorrs_Sent4RevBy", "ProjParticipant", Direction.One)]
        public ProjectParticipant SentForReviewBy { get; set; }
        [RelatedClass("ProjPart_OutCorrs_Sent4RevTo", "ProjParticipant", Direction.One)]
        public ProjectParticipant SentForReviewTo { get; set; }
        [RelatedClass("ProjPart_OutCorrs_LastModifiedBy", "ProjParticipant", Direction.One)]
        public ProjectParticipant LastModifiedBy { get; set; }
        [RelatedClass("ProjPart_OutCorrs_CreatedBy", "ProjParticipant", Direction.One)]
        public ProjectParticipant CreatedBy { get; set; }
        [RelatedClass("ProjPart_OutCorrs_IssBy", "ProjParticipant", Direction.One)]
        public ProjectParticipant IssuedBy { get; set; }
        [RelatedClass("ProjPart_OutCorrs_RecBy", "ProjParticipant", Direction.One)]
        public ProjectParticipant RecalledBy { get; set; }
        /// <summary>
        /// Templatable properties and their templates are separate Many relationships, targeting
        /// PckgItemAttr and PckgItemAttrTmpl respectively.
        /// </summary>
        [RelatedClass("OutCorr_TmplProps", "PckgItemAttr", Direction.Many)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }
        [RelatedClass("OutCorr_PropTmpls", "PckgItemAttrTmpl", Direction.Many)]
        public OutgoingPackageItemAttributeTemplate[] TemplatablePropertyTemplates { get; set; }
        [RelatedClass("OutCorr_OutCorrRecips", "OutCorrRecip", Direction.Many)]
        public OutgoingCorrespondenceRecipient[] Recipients { get; set; }
        [RelatedClass("OutCorr_OutCorrFls", "OutCorrFl", Direction.Many)]
        public OutgoingCorrespondenceFile[] Files { get; set; }
    }

    public class OutgoingCorrespondenceClass : Class<OutgoingCorrespondence>, IOutgoingCorrespondenceClass
    {
        public OutgoingCorrespondenceClass(Client client, string className)
            : base(client, className)
        { }
    }
}
