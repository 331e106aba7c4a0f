/*
 * A question within an incoming RFI: its text, who found it and when, a priority, and links to its
 * RFI, files, answers, per-recipient answers and answer property templates.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIQuestion : BtsEntity
    {
        [RelatedClass("IncRfi_IncRfiQstns", "IncRfi", Direction.One)]
        public IncomingRFI RFI { get; set; }

        [RelatedClass("IncRfiQstn_IncRFIQstnFls", "IncRFIQstnFl", Direction.Many)]
        public IncomingRFIQuestionFile[] Files { get; set; }

        [RelatedClass("IncRfiQstn_IncRFIQstnAnswrs", "IncRFIQstnAnswr", Direction.Many)]
        public IncomingRFIQuestionAnswer[] Answers { get; set; }

        [RelatedClass("IncRfiQstn_IncRFIQstnRcpntAnswrs", "IncRFIQstnRcpntAnswr", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswer[] RecipientAnswers { get; set; }

        /// <summary>
        /// The answer property templates reuse OutgoingPackageItemAttributeTemplate and are stored
        /// under the related class PckgItemAttrTmpl.
        /// </summary>
        [RelatedClass("IncRfiQstn_PropTmpls", "PckgItemAttrTmpl", Direction.Many)]
        public OutgoingPackageItemAttributeTemplate[] RecipientAnswerPropertyTemplates { get; set; }

        public string Text { get; set; }

        public string FoundBy { get; set; }

        public DateTime? FoundDate { get; set; }

        public PackageQuestionPriority Priority { get; set; }
    }
}
