namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerType : int
    {
        Preliminary = 1,
        Normal = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        DirectComment = 4
    }
}
