namespace BRIRIBEX.Model.Enum
{
    public enum ProjectLinkInviteResolution : int
    {
        Accepted = 1,
        Overdue = 2,
        Rejected = 3,
        Cancelled = 4,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Expired = Overdue,
        Deleted = 5,
    }
}
