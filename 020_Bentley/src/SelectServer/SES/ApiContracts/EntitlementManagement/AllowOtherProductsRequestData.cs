using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Request to set allow other products to the Bentley Group entitlement in usage country
    /// </summary>
    public class AllowOtherProductsRequestData
    {
        /// <summary>
        /// The group to change the 'allow other products' policy.
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// The ultimate in which the change should be made
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// Whether or not to allow other products
        /// </summary>
        public bool AllowOtherProducts { get; set; }
    }
}
