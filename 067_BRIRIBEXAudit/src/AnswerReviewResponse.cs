/*
 * Records a reviewer's verdict on an answer, with its date, answer type and comment.
 */
namespace BRIRIBEX.Audit
{
    public class AnswerReviewResponse :  IBtsAuditEntity
    {
        /// <summary>
        /// Starts at 1, so the default 0 is neither Accepted nor Rejected.
        /// </summary>
        public enum AnswerReviewResponseStatus
        {
            Accepted = 1,
            Rejected = 2,
        }

        public System.Guid AnswerId { get; set; }

        public System.DateTime ReviewDate { get; set; }

        public AnswerReviewResponseStatus ReviewType { get; set; }

        public Model.Enum.PackageQuestionAnswerType AnswerType { get; set; }

        public string ReviewComment { get; set; }
    }
}
