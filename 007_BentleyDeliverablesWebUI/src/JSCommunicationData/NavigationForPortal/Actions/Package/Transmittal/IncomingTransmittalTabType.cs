/*
 * Incoming transmittal tabs numbered 1 to 5, General through MyResponse, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal
{
    public enum IncomingTransmittalTabType {
        Unknown = 0,
        General,
        Recipients,
        Documents,
        Responses,
        MyResponse
    }
}
