/*
 * Outgoing correspondence tabs: General is 1 through Responses at 4, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Correspondence
{
    public enum OutgoingCorrespondenceTabType
    {
        Unknown = 0,
        General,
        Recipients,
        Scheduling,
        Responses
    }
}
