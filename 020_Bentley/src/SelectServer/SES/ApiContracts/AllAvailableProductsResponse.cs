using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the AllAvailableProducts SelectServerService API endpoint 
    /// </summary>
    public class AllAvailableProductsResponse
    {
        /// <summary>
        /// License status of the given activation key for products returned.
        /// </summary>
        public ActivationKeyStatus ActivationKeyStatus { get; set; }
        /// <summary>
        /// Product list containing AllAvailableProducts list from Product Catalog.
        /// </summary>
        public List<AvailableEntitlement>? AllProducts { get; set; }
    }
}
