namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionPriority : int
    {
        High = 1,
        Medium = 2,
        Low = 3,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Normal = Medium,
    }
}
