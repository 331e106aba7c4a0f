/*
 * Holds a person taking part in a project, with name, email, portal access, organisation
 * memberships, an internal flag and optional role, project link, invite and recipient data.
 * PWTrExternalProjectParticipant wraps one such person with flags for issuing submittals and
 * receiving transmittals.
 */
using BRIRIBEX.Model.Enum;

namespace TransmittalTypes
{
    public class PWTrExternalPerson
    {
        #region Variables
        public string FirstName;

        public string LastName;

        public bool HasPortalAccess;

        public string PortalLoginName;

        public string Email;

        public PWTrOrgMember[] Membership;

        /// <summary>
        /// Nullable, so null means no role is set.
        /// </summary>
        public ProjectParticipantRole? Role;

        public System.Guid? ProjectLinkId;

        public System.Guid? LinkInviteId;

        public System.Guid? RecipientId;

        public string ProjectLinkName;

        public bool IsInternal;

        public ProjectLinkStatus? InviteStatus;
        #endregion
    }

    /// <summary>
    /// This class holds additional information about activities that current user can/can't
    /// do with the Person
    /// </summary>
    public class PWTrExternalProjectParticipant
    {
        public PWTrExternalPerson Person;

        public bool CanIssueSubmittals;

        public bool CanReceiveTransmittals;
    }
}
