using System;
using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents a entitlement check request
    /// </summary>
    public class EntitlementCheckRequestData
    {
        /// <summary>
        /// The activation key
        /// </summary>
        public string? ActivationKey { get; set; }
        /// <summary>
        /// The machine name
        /// </summary>
        [Required]
        public string? MachineName { get; set; }
        /// <summary>
        /// The product id, as per Select Server's Product catalog
        /// </summary>
        [Required]
        public int ProductId { get; set; }
        /// <summary>
        /// The feature string
        /// </summary>
        public string? FeatureString { get; set; }
        /// <summary>
        /// The user IMS ID
        /// </summary>
        public Guid ImsId { get; set; }
    }
}
