namespace BRIRIBEX.Model.Enum
{
    public enum PackageFileType : int
    {
        CoverLetter = 0,
        PackageDocumentsFile = 1,
        PackageResponsesFile = 2,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        DocumentsFile = PackageDocumentsFile,
        ResponseFile = PackageResponsesFile,
        CodeFile = 3,
    }
}
