/*
 * RFI states 0 to 5; Draft is the default and Submittal the highest value.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum RFIStatuses
    {
        Draft = 0,
        IssueInProgress = 1,
        Issued = 2,
        Recalled = 3,
        Rejected = 4,
        Submittal = 5
    }
}
