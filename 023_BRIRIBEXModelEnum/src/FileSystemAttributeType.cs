namespace BRIRIBEX.Model.Enum
{
    public enum FileSystemAttributeType
    {
        None = 0,
        FileName = 1,
        FileSize = 2,
        UploadTime = 3,

        // names that the transmittal service client (BTSTypes) uses
        NA = None,
        CreationDate = UploadTime,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Filename = FileName,
    }
}
