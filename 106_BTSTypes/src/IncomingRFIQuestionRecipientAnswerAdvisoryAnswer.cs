/*
 * Models an advisor's answer attached to one recipient answer. It names the advising
 * IncomingPackageRecipient and holds an AdvisoryAnswerStatus, the text, a required due date, an
 * optional answered date and an IsDeleted flag. It owns files, related packages and templatable
 * properties of the same types the recipient answer uses, but through relationship names of its
 * own. The wrapper derives from DeleteClass.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiQuestionRecipientAnswerAdvisoryAnswer : BtsEntity
    {
        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrAdvsAnswrs", "IncRFIQstnRcpntAnswr", Direction.One)]
        public IncomingRfiQuestionRecipientAnswer Answer { get; set; }
        [RelatedClass("IPRecip_IncRFIQstnRcpntAnswrAdvsAnswrs", "IPRecip", Direction.One)]
        public IncomingPackageRecipient AdvisorRecipient { get; set; }
        public AdvisoryAnswerStatus Status { get; set; }
        public string Text { get; set; }
        /// <summary>
        /// AnswerDueDate is non-nullable, so an unset value reads as DateTime.MinValue.
        /// </summary>
        public DateTime AnswerDueDate { get; set; }
        public DateTime? AnsweredDate { get; set; }
        public bool IsDeleted { get; set; }

        /// <summary>
        /// Files and RelatedPackages reuse the recipient-answer file and package types. The Answer
        /// property of those types points at an IncomingRfiQuestionRecipientAnswer, not at this
        /// advisory answer.
        /// </summary>
        [RelatedClass("IncRFIQstnRcpntAnswrAdvsAnswr_IncRFIQstnRcpntAnswrFls", "IncRFIQstnRcpntAnswrFl", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswerFile[] Files { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswrAdvsAnswr_IncRFIQstnRcpntAnswrRltdPckgs", "IncRFIQstnRcpntAnswrRltdPckg", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswerRelatedPackage[] RelatedPackages { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswrAdvsAnswr_TmplProps", "PckgItemAttr", Direction.Many)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }
    }

    public class IncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass : DeleteClass<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer>, IIncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass
    {
        public IncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass(Client client, string className)
            : base(client, className)
        { }
    }
}
