using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// An entitlement group, as stored in Dynamo
    /// </summary>
    public class EntitlementGroup
    {
        /// <summary>
        /// The group ID, a randomly-generated GUID
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// The name of the group (not unique)
        /// </summary>
        public string? GroupName { get; set; }
        /// <summary>
        /// A textual description of the group
        /// </summary>
        public string? Description { get; set; }
        /// <summary>
        /// The SAP country iso that the group belongs to
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// The number of restricted applications defined for this group
        /// </summary>
        public int RestrictedApplicationCount { get; set; }
        /// <summary>
        /// All activation keys associated with this group
        /// </summary>
        public List<string>? ActivationKeys { get; set; }
        /// <summary>
        /// Whether or not to allow other (non-restricted) applications to be entitled
        /// </summary>
        public bool AllowOtherProducts { get; set; }
    }
}
