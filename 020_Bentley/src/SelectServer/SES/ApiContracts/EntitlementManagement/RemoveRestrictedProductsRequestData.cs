using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Request to remove products from an entitlement group
    /// </summary>
    public class RemoveRestrictedProductsRequestData
    {
        /// <summary>
        /// The group to remove the given products from
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// An optional Ultimate - if specified, the service will rm onto the given ultimate
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// Products to remove
        /// </summary>
        public List<Product>? ProductsToRemove { get; set; }
    }
}
