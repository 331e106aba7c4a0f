/*
 * Two choice sets that share None and Overwrite, with the second adding Merge as 2.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum CopyAction
    {
        None = 0,

        Overwrite = 1
    }

    public enum CopyActionMergeable
    {
        None = 0,

        Overwrite = 1,

        Merge = 2
    }
}
