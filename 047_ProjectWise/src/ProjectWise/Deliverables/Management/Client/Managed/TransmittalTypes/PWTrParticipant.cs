/*
 * Participant entry extending InternalUserPermissions with a type, key, name and role.
 * OriginalState and OriginalRole hold a second permissions object and role string beside the
 * current ones.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Helpers;
    public class PWTrParticipant : InternalUserPermissions
    {
        public ProjectWiseParticipantType Type;
        public string Key;
        public string Name;
        public bool ExplicitlyAdded;

        public InternalUserPermissions OriginalState { get; set; }
        public string Role { get; set; }
        public string OriginalRole { get; set; }
    }
}
