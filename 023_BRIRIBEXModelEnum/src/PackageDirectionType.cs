/*
 * Direction of a package; None (0) is the enum's default value.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageDirectionType : int
    {
        None = 0,
        Incoming = 1,
        Outgoing = 2
    }
}
