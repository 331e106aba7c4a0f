/*
 * Draft RFI tabs: Question is 1, Scheduling 2, after Unknown at zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi
{
    public enum DraftRfiTabType
    {
        Unknown = 0,
        Question,
        Scheduling,
    }
}
