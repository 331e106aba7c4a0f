/*
 * Internal project user: InternalUserPermissions extended with identity, role and organization
 * fields. It also holds LastSnapshot, a second InternalUserPermissions instance, and PartOf, a
 * sequence of strings.
 */
using System;
using System.Collections.Generic;

using BRIRIBEX.Model.Enum;

using BTSTypes;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTrInternalPerson : InternalUserPermissions
    {
        public Guid Id;
        public string Email;
        public string Name;
        public string Surname;
        public string RoleTitle;
        public string OriginalRole;
        public bool ExplicitlyAdded;
        public bool IsProjectManager;

        public InternalUserPermissions LastSnapshot { get; set; }

        public IEnumerable<string> PartOf { get; set; }

        public string ExternalID;
        public string AccountUri;
        public string PortalEmail;
        public string OrganizationName;
    }
}
