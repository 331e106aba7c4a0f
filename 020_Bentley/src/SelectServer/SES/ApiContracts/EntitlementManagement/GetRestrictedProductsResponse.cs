/*
 * Lists the restricted products of one entitlement group within an ultimate, together with the
 * group's flag for allowing other products.
 */
using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    public class GetRestrictedProductsResponse
    {
        public Guid GroupId { get; set; }
        public long UltimateId { get; set; }
        public List<RestrictedProduct>? Products { get; set; }
        public bool AllowOtherProducts { get; set; }
    }
}
