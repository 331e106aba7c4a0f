/*
 * Maps an answer to an incoming RFI question as a BtsEntity, along with a wrapper class derived
 * from GetClass. Each relationship property carries a RelatedClass attribute naming a
 * relationship, a target class and a direction. The answer links to one question and one
 * recipient, and to many files, related packages and templatable properties. ReactedByInfo keeps a
 * raw string and a parsed ExternalRecipientInfo side by side.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIQuestionAnswer : BtsEntity
    {
        [RelatedClass("IncRfiQstn_IncRFIQstnAnswrs", "IncRfiQstn", Direction.One)]
        public IncomingRFIQuestion Question { get; set; }
        public string Text { get; set; }
        public PackageQuestionAnswerType Type { get; set; }
        public DateTime? AnsweredDate { get; set; }
        /// <summary>
        /// This relationship name also appears on IncomingRfiRecipient.Answers with direction Many,
        /// so one recipient can hold several of these answers.
        /// </summary>
        [RelatedClass("IncRfiRecip_IncRFIQstnAnswrs", "IncRfiRecip", Direction.One)]
        public IncomingRfiRecipient Recipient { get; set; }
        public ExternalRecipientInfo ReactedBy;
        private string m_reactedByInfo;

        [RelatedClass("IncRFIQstnAnswr_IncRFIQstnAnswrFls", "IncRFIQstnAnswrFl", Direction.Many)]
        public IncomingRFIQuestionAnswerFile[] Files { get; set; }

        //metadata fields
        [RelatedClass("IncRFIQstnAnswr_IncRFIQstnAnswrRltdPckgs", "IncRFIQstnAnswrRltdPckg", Direction.Many)]
        public IncomingRfiQuestionAnswerRelatedPackage[] RelatedPackages { get; set; }

        //template props
        [RelatedClass("IncRFIQstnAnswr_TmplProps", "PckgItemAttr", Direction.Many)]
        public OutgoingPackageTemplatableProperty[] TemplatableProperties { get; set; }
        public int Iteration { get; set; }
        public PackageQuestionAnswerReactionType? ReactionType { get; set; }
        public DateTime? ReactionDueDate { get; set; }
        public DateTime? ReactedDate { get; set; }
        public string ReactionText { get; set; }
        public string ReactedByInfo { 
            // Returns ReactedBy.Email whenever ReactedBy is set, and the stored raw string
            // otherwise. If GetObject yields null, the raw string still reads back.
            get
            {
                return ReactedBy == null ? m_reactedByInfo : ReactedBy.Email;
            } 
            // Stores the raw value before parsing it. Assigning the public ReactedBy field
            // directly changes what the getter returns without touching m_reactedByInfo.
            set
            {
                m_reactedByInfo = value;
                ReactedBy = ExternalRecipientInfo.GetObject(m_reactedByInfo);
            }
        }
    }

    public class IncomingRFIQuestionAnswerClass : GetClass<IncomingRFIQuestionAnswer>, IIncomingRFIQuestionAnswerClass
    {
        public IncomingRFIQuestionAnswerClass(Client client, string className)
            : base(client, className)
        { }
    }
}
