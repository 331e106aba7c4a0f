/*
 * Incoming RFI tabs: Question is 1, Response 2, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi
{
    public enum IncomingRfiTabType
    {
        Unknown = 0,
        Question,
        Response,
    }
}
