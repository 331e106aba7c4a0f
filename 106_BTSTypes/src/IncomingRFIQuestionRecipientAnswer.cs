/*
 * Models a recipient's answer to an incoming RFI question. It is tied to one question, one
 * IncomingPackageRecipient and one reviewing ProjectParticipant, and it owns advisory answers,
 * files, related packages and templatable properties. Review data sits beside the answer: a
 * ReviewState, request and review comments, and their dates. Unlike most neighbouring wrappers,
 * its class wrapper derives from GetUpdateClass.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiQuestionRecipientAnswer : BtsEntity
    {
        public string Text { get; set; }
        public PackageQuestionAnswerType Type { get; set; }

        [RelatedClass("IncRfiQstn_IncRFIQstnRcpntAnswrs", "IncRfiQstn", Direction.One)]
        public IncomingRFIQuestion Question { get; set; }
        [RelatedClass("IPRecip_IncRFIQstnRcpntAnswrs", "IPRecip", Direction.One)]
        public IncomingPackageRecipient Recipient { get; set; }
        /// <summary>
        /// These relationship names match the Answer properties on the advisory answer, recipient
        /// answer file and recipient answer related package types, which point back here with
        /// direction One.
        /// </summary>
        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrAdvsAnswrs", "IncRFIQstnRcpntAnswrAdvsAnswr", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswerAdvisoryAnswer[] AdvisoryAnswers { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrFls", "IncRFIQstnRcpntAnswrFl", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswerFile[] Files { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrRltdPckgs", "IncRFIQstnRcpntAnswrRltdPckg", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswerRelatedPackage[] RelatedPackages { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswr_TmplProps", "PckgItemAttr", Direction.Many)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }
        [RelatedClass("ProjParticipant_IncRFIQstnRcpntAnswr_Reviewer", "ProjParticipant", Direction.One)]
        public ProjectParticipant Reviewer { get; set; }
        public int Iteration { get; set; }
        /// <summary>
        /// AnswerDueDate is a non-nullable DateTime, so an unset value is DateTime.MinValue rather
        /// than null, while AnsweredDate and the review dates can be null.
        /// </summary>
        public DateTime AnswerDueDate { get; set; }
        public DateTime? AnsweredDate { get; set; }

        //reviews
        public ReviewState ReviewStatus { get; set; }
        public string ReviewComment { get; set; }
        public string ReviewRequestComment { get; set; }
        public DateTime? ReviewDate { get; set; }
        public DateTime? ReviewRequestDate { get; set; }
        public DateTime? LastModified { get; set; }
    }

    public class IncomingRfiQuestionRecipientAnswerClass : GetUpdateClass<IncomingRfiQuestionRecipientAnswer>, IIncomingRfiQuestionRecipientAnswerClass
    {
        public IncomingRfiQuestionRecipientAnswerClass(Client client, string className)
            : base(client, className)
        { }
    }
}
