using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementAdminService
{
    /// <summary>
    /// ClearCachedEntitlements contract
    /// </summary>
    public class ClearCachedEntitlementsRequest
    {
        /// <summary>
        /// Gets or sets Ultimate.
        /// </summary>
        public Bentley.SES.ApiContracts.Core.Ultimate Ultimate { get; set; }

        /// <summary>
        /// Gets or sets products.
        /// </summary>
        public List<Product> Products { get; set; }
    }
}
