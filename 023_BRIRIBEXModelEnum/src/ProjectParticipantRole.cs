namespace BRIRIBEX.Model.Enum
{
    public enum ProjectParticipantRole : int
    {
        ProjectManager = 1,
        DocumentController = 2,
        TeamMember = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        NotSet = 0,
        RESTRICTED = 4
    }
}
