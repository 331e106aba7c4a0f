using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Used to request the creation of an activation key which is tied specifically to a group
    /// </summary>
    public class CreateActivationKeyForGroupRequestData
    {
        /// <summary>
        /// The group id to which the key should be associated
        /// </summary>
        public Guid GroupId;
        /// <summary>
        /// The ultimate in which the key should be created
        /// </summary>
        public long UltimateId;
    }
}
