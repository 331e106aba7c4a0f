/*
 * Groups a project's internal users, removed users, participants and roles as plain arrays, with
 * no logic.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWInternalParticipantPermissions
    {
        public PWTrInternalPerson[] Users;
        public PWTrInternalPerson[] RemovedUsers;
        public PWTrParticipant[] Participants;
        public PWTrRole[] Roles;
    }
}
