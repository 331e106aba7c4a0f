/*
 * Draft transmittal tabs numbered 1 to 5, General through Responses, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal
{
    public enum DraftTransmittalTabType
    {
        Unknown = 0,
        General,
        Recipients,
        Documents,
        Scheduling,
        Responses
    }
}
