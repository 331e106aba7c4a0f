/*
 * Draft correspondence tabs: General is 1, Recipients 2, Scheduling 3, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Correspondence
{
    public enum DraftCorrespondenceTabType
    {
        Unknown = 0,
        General,
        Recipients,
        Scheduling
    }
}
