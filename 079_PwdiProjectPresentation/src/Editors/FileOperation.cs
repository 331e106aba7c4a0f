/*
 * Enumerates choices for a file action; Cancel comes first and so is the default.
 */
namespace PwdiProjectPresentation.Editors
{
    public enum FileOperation
    {
        Cancel,
        Overwrite,
        CreateVersion,
        Skip,
        EditCopy, SaveAs
    }
}
