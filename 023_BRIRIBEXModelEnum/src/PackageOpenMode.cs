/*
 * Modes for opening a package; None (0) is the enum default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageOpenMode : int
    {
        None = 0,
        ResponsesTab = 1,
        MyResponsesTab = 2
    }
}
