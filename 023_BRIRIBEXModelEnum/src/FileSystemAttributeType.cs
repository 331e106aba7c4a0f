namespace BRIRIBEX.Model.Enum
{
    public enum FileSystemAttributeType
    {
        None = 0,
        FileName = 1,
        FileSize = 2,
        UploadTime = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        NA = 4,
        CreationDate = 5
    }
}
