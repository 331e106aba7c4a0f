/*
 * Package folder kinds numbered 1 to 4; the default 0 names no member.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageFolderType: int
    {
        Root = 1,
        UserCreated = 2,
        ReferencesRoot = 3,
        References = 4
    }
}
