/*
 * Data holder for one response to an RFI. It is identified by its own Id and by RecipientId, and
 * carries the answer text, type, attachments, advisory responses, custom attributes and an integer
 * Iteration. Separate field groups record a reaction to the answer and a review of it, each with
 * its own nullable dates.
 */
using System;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using BRIRIBEX.Model.Enum;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using ProjectWise.Deliverables.Management.Client.Managed.Properties;

    public class PWRFIResponse
    {
        public Guid Id;
        public Guid RecipientId;
        public string Text;
        public PackageQuestionAnswerType Type;
        public PWResponseAttachment[] Attachments;
        public PWRFIAdvisoryResponse[] AdvisoryResponses;
        public int Iteration;

        public DateTime? AnswerDueDate;
        public DateTime? AnsweredDate;

        public string ReactionText;
        public PWTrExternalPerson ReactedBy;
        /// <summary>
        /// Nullable, so a response with no reaction type set can be told apart from one that has
        /// one.
        /// </summary>
        public PackageQuestionAnswerReactionType? ReactionType;
        public DateTime? ReactedDate;
        public DateTime? ReactionDueDate;
        public PWRFIAttribute[] CustomAttributes;
        // review
        public string ReviewRequestComment;
        public DateTime? ReviewRequestDate;
        public string ReviewComment;
        public DateTime? ReviewDate;
        public PWTrExternalPerson Reviewer;
        /// <summary>
        /// Not nullable, unlike the review dates, so it always holds some ReviewState value.
        /// </summary>
        public ReviewState ReviewStatus;
    }
}
