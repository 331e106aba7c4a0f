namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionAnswerType : int
    {
        Preliminary = 1,
        Normal = 2
    }
}
