/*
 * Plain holder for the user, removed-user, participant and role arrays of internal participant
 * permissions.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWInternalParticipantPermissions
    {
        public PWTrInternalPerson[] Users;
        public PWTrInternalPerson[] RemovedUsers;
        public PWTrParticipant[] Participants;
        public PWTrRole[] Roles;
    }
}
