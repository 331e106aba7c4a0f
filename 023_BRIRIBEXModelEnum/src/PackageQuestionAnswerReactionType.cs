/*
 * Reactions to an answer: Accepted (1) or Rejected (2); 0 is unnamed.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerReactionType : int
    {
        Accepted = 1,
        Rejected = 2
    }
}
