using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// The data contained in an API call to associate or disassociate a group to an activation key
    /// </summary>
    public class AssignKeyToGroupRequestData
    {
        /// <summary>
        /// The group to associate the key to. Implicitly specifies whether to associate or disassociate.
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// The key itself
        /// </summary>
        public string? ActivationKey { get; set; }
    }
}
