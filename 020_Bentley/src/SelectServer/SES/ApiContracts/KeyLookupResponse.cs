using System;
using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the BuildingProductsService EntitlementPortal API endpoint End_To_End_Key_Lookup 
    /// </summary>
    public class KeyLookupResponse
    {
        /// <summary>
        /// SAP entitled with this activation key
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// The SAP country code
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// The SAP name
        /// </summary>
        public string? UltimateName { get; set; }
        /// <summary>
        /// The activation key being looked up
        /// </summary>
        public string? ActivationKey { get; set; }
        public Guid? EntitlementGroupId { get; set; }
    }
}
