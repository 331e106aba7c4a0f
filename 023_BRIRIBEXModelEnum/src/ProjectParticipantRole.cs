namespace BRIRIBEX.Model.Enum
{
    public enum ProjectParticipantRole : int
    {
        ProjectManager = 1,
        DocumentController = 2,
        TeamMember = 3,

        // names that the transmittal service client (BTSTypes) uses
        NotSet = 0,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Admin = ProjectManager,
        ProjectOwner = ProjectManager,
        ProjectParticipant = TeamMember,
        RESTRICTED = 4,
    }
}
