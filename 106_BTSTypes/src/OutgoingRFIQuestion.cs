/*
 * Data shape for one question on an outgoing RFI, holding its text, finder, date and priority. It
 * has a RelatedClass link back to the parent RFI and FromClass links to attached files, answers
 * and templates for recipient answer properties.
 */
using WSGSharp;
using System;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OutgoingRFIQuestion : BtsEntity
    {
        /// <summary>
        /// Shares the relationship name OutRFI_OutRFIQstns with OutgoingRFI.Questions.
        /// </summary>
        [RelatedClass("OutRFI_OutRFIQstns", "OutRFI", WSGSharp.Direction.ToClass)]
        public OutgoingRFI RFI { get; set; }

        [RelatedClass("OutRFIQstn_OutRFIQstnFls", "OutRFIQstnFl", WSGSharp.Direction.FromClass)]
        public OutgoingRFIQuestionFile[] Files { get; set; }

        [RelatedClass("OutRFIQstn_OutRFIQstnAnswrs", "OutRFIQstnAnswr", WSGSharp.Direction.FromClass)]
        public OutgoingRFIQuestionAnswer[] Answers { get; set; }

        [RelatedClass("OutRFIQstn_PropTmpls", "PckgItemAttrTmpl", WSGSharp.Direction.FromClass)]
        public OutgoingPackageItemAttributeTemplate[] RecipientAnswerPropertyTemplates { get; set; }

        public string Text { get; set; }

        public string FoundBy { get; set; }

        public DateTime? FoundDate { get; set; }

        public PackageQuestionPriority Priority { get; set; }
    }
}
