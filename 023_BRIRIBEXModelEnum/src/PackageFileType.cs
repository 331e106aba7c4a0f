namespace BRIRIBEX.Model.Enum
{
    public enum PackageFileType : int
    {
        CoverLetter = 0,
        PackageDocumentsFile = 1,
        PackageResponsesFile = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        CodeFile = 3
    }
}
