namespace BRIRIBEX.Model.Enum
{
    public enum CompressType
    {
        PackageDocumentsFile = 1,
        PackageResponsesFile,

        // names that the transmittal service client (BTSTypes) uses
        Documents = PackageDocumentsFile,
        Responses = PackageResponsesFile
    }
}
