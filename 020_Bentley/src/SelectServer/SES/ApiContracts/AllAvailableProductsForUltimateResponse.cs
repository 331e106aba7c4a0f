using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the EntitlementService.GetAllProductsForUltimate API endpoint
    /// </summary>
    public class AllAvailableProductsForUltimateResponse
    {
        /// <summary>
        /// Product list containing AllAvailableProducts list from Product Catalog.
        /// </summary>
        public List<AvailableEntitlement>? AllProducts { get; set; }
    }
}
