/*
 * Adds the review request's date, state, comment and reviewer to the full Answer record.
 */
namespace BRIRIBEX.Audit
{
    public class AnswerReviewRequest :  Answer, IBtsAuditEntity
    {
        /// <summary>
        /// Values start at 1, so a default of 0 matches no member.
        /// </summary>
        public enum AnswerReviewRequestStatus
        {
            Sent = 1,
            Cancelled = 2,
        }

        public System.DateTime RequestDate { get; set; }
        public AnswerReviewRequestStatus RequestState { get; set; }
        public string ReviewRequestComment { get; set; }
        public Info.User ReviewerInfo { get; set; }
    }
}
