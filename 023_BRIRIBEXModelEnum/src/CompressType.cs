/*
 * Two compression targets numbered 1 and 2, leaving zero unnamed.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum CompressType
    {
        PackageDocumentsFile = 1,
        PackageResponsesFile
    }
}
