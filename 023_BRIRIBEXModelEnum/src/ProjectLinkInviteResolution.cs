namespace BRIRIBEX.Model.Enum
{
    public enum ProjectLinkInviteResolution : int
    {
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Cancelled = 4,
        // Members callers name that no first-commit member is, each with a value of its own
        Expired = 6,
        Deleted = 5
    }
}
