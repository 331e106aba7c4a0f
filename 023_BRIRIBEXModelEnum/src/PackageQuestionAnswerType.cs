namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerType : int
    {
        Preliminary = 1,
        Normal = 2,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Private = Preliminary,
        RFC = 3,
        DirectComment = 4,
    }
}
