/*
 * Participant kinds numbered from 1, so a default zero value matches no member.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public enum ProjectWiseParticipantType
    {
        Everyone = 1,
        Group = 2,
        UserList = 3,
        User = 4
    }
}
