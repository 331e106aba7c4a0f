/*
 * Outgoing transmittal tabs numbered 1 to 5, General through Responses, with Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal
{
    public enum OutgoingTransmittalTabType
    {
        Unknown = 0,
        General,
        Recipients,
        Documents,
        Scheduling,
        Responses,
    }
}
