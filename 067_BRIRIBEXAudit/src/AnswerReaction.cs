/*
 * Records a reaction to an answer: the answer's text and type, who reacted, how and when, and the
 * optional response and due dates.
 */
namespace BRIRIBEX.Audit
{
    public class AnswerReaction :  IBtsAuditEntity
    {
        public System.Guid AnswerId { get; set; }
        public System.Guid QuestionId { get; set; }
        public string AnswerText { get; set; }
        public Model.Enum.PackageQuestionAnswerType AnswerType { get; set; }
        public System.DateTime ReactedDate { get; set; }
        public Model.Enum.PackageQuestionAnswerReactionType ReactionType { get; set; }
        public System.DateTime? RespondedDate { get; set; }
        public int Iteration { get; set; }

        public string ReactionText { get; set; }

        public Info.User ReactedByUser { get; set; }

        /// <summary>
        /// Both are nullable, so a reaction can be recorded without any due-date values.
        /// </summary>
        public System.DateTime? OldResponseDueDate { get; set; }
        public System.DateTime? NewResponseDueDate { get; set; }
    }
}
