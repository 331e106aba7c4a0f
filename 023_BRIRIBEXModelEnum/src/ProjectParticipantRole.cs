namespace BRIRIBEX.Model.Enum
{
    public enum ProjectParticipantRole : int
    {
        ProjectManager = 1,
        DocumentController = 2,
        TeamMember = 3
    }
}
