/*
 * Kinds of package file; CoverLetter is 0, so it is the default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageFileType : int
    {
        CoverLetter = 0,
        PackageDocumentsFile = 1,
        PackageResponsesFile = 2
    }
}
