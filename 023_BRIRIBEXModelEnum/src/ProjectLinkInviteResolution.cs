/*
 * Outcomes of a project link invite; values start at 1, none is 0.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ProjectLinkInviteResolution : int
    {
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Cancelled = 4
    }
}
