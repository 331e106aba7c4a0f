/*
 * Link states from 0 to 5; Pending (0) is the default and AcceptedJoined is last at 5.
 */
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum ProjectLinkStatus
    {
        Pending = 0,
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Deleted = 4,
        AcceptedJoined = 5
    }
}
