using System;
using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the request from the EntitlementManagerService EntitlementCheckWithRestrictions API endpoint 
    /// </summary>
    public class EntitlementCheckWithRestrictionsRequestData
    {
        /// <summary>
        /// Specifies the current count, must be provided
        /// </summary>
        [Required]
        public int CurrentCount { get; set; }
        /// <summary>
        /// The product Id the to check, as per Select Server's Product catalog
        /// </summary>
        [Required]
        public int ProductId { get; set; }
        /// <summary>
        /// The feature string, if provided must match what's in Select Server's Product catalog
        /// </summary>
        public string? FeatureString { get; set; }
        /// <summary>
        /// The request end date, must be provided
        /// </summary>
        [Required]
        public DateTime EndDate { get; set; }
        /// <summary>
        /// The product activation key
        /// </summary>
        [Required]
        public string? ActivationKey { get; set; }
        /// <summary>
        /// The machine name
        /// </summary>
        [Required]
        public string? MachineName { get; set; }
    }
}
