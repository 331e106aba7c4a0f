/*
 * Attribute kinds 0 to 3, with None as the zero default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum FileSystemAttributeType
    {
        None = 0,
        FileName = 1,
        FileSize = 2,
        UploadTime = 3
    }
}
