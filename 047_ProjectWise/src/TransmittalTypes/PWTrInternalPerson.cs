/*
 * Holds an internal project user with identity, role fields and a project-manager flag. It
 * inherits InternalUserPermissions, keeps a separate InternalUserPermissions in LastSnapshot, and
 * lists strings in PartOf.
 */
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace TransmittalTypes
{
    public class PWTrInternalPerson : InternalUserPermissions
    {
        #region Variables
        public System.Guid Id;

        public string Email;

        public string Name;

        public string Surname;

        public string RoleTitle;

        public string OriginalRole;

        public bool ExplicitlyAdded;

        public bool IsProjectManager;
        #endregion

        public InternalUserPermissions LastSnapshot { get; set; }
        public IEnumerable<string> PartOf { get; set; }
    }
}
