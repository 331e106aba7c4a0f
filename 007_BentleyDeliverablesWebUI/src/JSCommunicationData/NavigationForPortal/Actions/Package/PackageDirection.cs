/*
 * Package direction: Draft, Incoming or Outgoing, with Unknown as the zero default.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package
{
    public enum PackageDirection
    {
        Unknown = 0,
        Draft,
        Incoming,
        Outgoing
    }
}
