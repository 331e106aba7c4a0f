/*
 * Carries a response and its nested advisory answers as plain data. Each PWRFIResponse has its own
 * text, attachments, custom attributes, iteration number and due and answered dates. It may also
 * carry an optional reaction and a review request and outcome. Its AdvisoryResponses array holds
 * the PWRFIAdvisoryResponse entries, each tied to an advisor recipient with its own status.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWRFIAdvisoryResponse {
        public System.Guid Id;
        public PWTrRecipient AdvisorRecipient;
        public PWAdvisoryAnswerStatus Status;
        public string Text;
        /// <summary>
        /// Unlike the response-level due date, this one is not nullable, so an unset value reads as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime AnswerDueDate;
        public DateTime? AnsweredDate;
        public PWResponseAttachment[] Attachments;
        public bool IsDeleted;
        public bool IsAddedByMe;
        public PWRFIAttribute[] CustomAttributes;
        public PWTrExternalPerson RespondTo;
    }
    public class PWRFIResponse {
        public System.Guid Id;
        public System.Guid RecipientId;
        public string Text;
        public PackageQuestionAnswerType Type;
        public PWResponseAttachment[] Attachments;
        public PWRFIAdvisoryResponse[] AdvisoryResponses;
        /// <summary>
        /// Sits beside the per-response due and answered dates, so each iteration carries its own
        /// schedule.
        /// </summary>
        public int Iteration;
        public DateTime? AnswerDueDate;
        public DateTime? AnsweredDate;
        public string ReactionText;
        public PWTrExternalPerson ReactedBy;
        public PackageQuestionAnswerReactionType? ReactionType;
        public DateTime? ReactedDate;
        public DateTime? ReactionDueDate;
        public PWRFIAttribute[] CustomAttributes;
        public string ReviewRequestComment;
        public DateTime? ReviewRequestDate;
        public string ReviewComment;
        public DateTime? ReviewDate;
        public PWTrExternalPerson Reviewer;
        public ReviewState ReviewStatus;
    }
}
