namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionPriority : int
    {
        High = 1,
        Medium = 2,
        Low = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        Normal = 4
    }
}
