namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerReactionType : int
    {
        Accepted = 1,
        Rejected = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        Approve = 3
    }
}
