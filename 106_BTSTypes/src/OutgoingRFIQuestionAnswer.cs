/*
 * Data shape for an answer to an outgoing RFI question. It holds the answer text, type and dates,
 * an optional reaction with its type, author, text and dates, and an Iteration number. It also has
 * FromClass links to files, related packages and templatable properties. Question links back
 * through the same relationship name as OutgoingRFIQuestion.Answers.
 */
using WSGSharp;
using System;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OutgoingRFIQuestionAnswer : BtsEntity
    {
        [RelatedClass("OutRFIQstn_OutRFIQstnAnswrs", "OutRFIQstn", WSGSharp.Direction.ToClass)]
        public OutgoingRFIQuestion Question { get; set; }

        public string Text { get; set; }

        public PackageQuestionAnswerType Type { get; set; }

        public DateTime DueDate { get; set; }

        public DateTime Date { get; set; }

        /// <summary>
        /// ReactionType and ReactedDate are nullable while ReactionDueDate is not, so an answer can
        /// be stored with those two left empty.
        /// </summary>
        public PackageQuestionAnswerReactionType? ReactionType { get; set; }

        [RelatedClass("ProjParticipant_OutRFIQstnAnswrs_RctdBy", "ProjParticipant", WSGSharp.Direction.ToClass)]
        public ProjectParticipant ReactedBy { get; set; }

        public int Iteration { get; set ; }

        public DateTime ReactionDueDate { get; set; }

        public DateTime? ReactedDate { get; set; }

        public string ReactionText { get; set; }

        [RelatedClass("OutRFIQstnAnswr_OutRFIQstnAnswrFls", "OutRFIQstnAnswrFl", WSGSharp.Direction.FromClass)]
        public OutgoingRFIQuestionAnswerFile[] Files { get; set; }

        [RelatedClass("OutRFIQstnAnswr_OutRFIQstnAnswrRltdPckgs", "OutRFIQstnAnswrRltdPckg", WSGSharp.Direction.FromClass)]
        public OutgoingRfiQuestionAnswerRelatedPackage[] RelatedPackages { get; set; }

        [RelatedClass("OutRFIQstnAnswr_TmplProps", "PckgItemAttr", WSGSharp.Direction.FromClass)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }
    }
}
