/*
 * Incoming correspondence tabs: General is 1, Recipients 2, Responses 3, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Correspondence
{
    public enum IncomingCorrespondenceTabType
    {
        Unknown = 0,
        General,
        Recipients,
        Responses
    }
}
