using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Request to add products to an entitlement group
    /// </summary>
    public class AddRestrictedProductsRequestData
    {
        /// <summary>
        /// The group to add the given products to
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// An optional Ultimate - if specified, the service will add onto the given ultimate
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// Products to add
        /// </summary>
        public List<EntitledProduct>? ProductsToAdd { get; set; }
    }
}
