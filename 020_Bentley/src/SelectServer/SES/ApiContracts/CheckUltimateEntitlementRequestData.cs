using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents a request to check ultimate entitlement for product wtih featurestring and count
    /// </summary>
    public class CheckUltimateEntitlementRequestData
    {
        /// <summary>
        /// The ultimate SAP ID
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// The country iso
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// The product id, as per Select Server's Product catalog
        /// </summary>
        [Required]
        public int ProductId { get; set; }
        /// <summary>
        /// The feature string
        /// </summary>
        public string? FeatureString { get; set; }
    }
}
