/*
 * Transmittal states 0 to 6; Draft is 0 and the default, and Rejected is last at 6.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum TransmittalStatuses
    {
        Draft = 0,
        DispatchInProgress = 1,
        DispatchCompleted = 2,
        Recalled = 3,
        Submittal = 4,
        Archived = 5,
        Rejected = 6
    }
}
