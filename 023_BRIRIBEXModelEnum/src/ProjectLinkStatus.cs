/*
 * Pending is 0; values 1 to 3 match ProjectLinkInviteResolution names and numbers.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ProjectLinkStatus : int
    {
        Pending = 0,
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Deleted = 4,
        AcceptedJoined = 5
    }
}
