/*
 * Outgoing RFI tabs: Question is 1, Response 2, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi
{
    public enum OutgoingRfiTabType
    {
        Unknown = 0,
        Question,
        Response
    }
}
