/*
 * Which package list is meant: Draft 0, Outgoing 1, Incoming 2, used by the reload and refresh
 * callbacks.
 */
namespace Bentley.Deliverables.WebUI
{
    public enum PackageListType
    {
        Draft = 0,
        Outgoing = 1,
        Incoming = 2
    }
}
