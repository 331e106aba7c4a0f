/*
 * Holds a participant's type, key, name and role, and inherits InternalUserPermissions.
 * OriginalState and OriginalRole keep a second permissions object and role beside the current
 * ones.
 */
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;

namespace TransmittalTypes
{
    public class PWTrParticipant : InternalUserPermissions
    {
        #region Variables
        public ProjectWiseParticipantType Type;

        public InternalUserPermissions OriginalState { get; set; }

        public string Key;

        public string Name;

        public bool ExplicitlyAdded;

        public string Role { get; set; }

        public string OriginalRole { get; set; }
        #endregion
    }
}
