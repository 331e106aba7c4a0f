namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the EntitlementCheck SelectServerService API endpoint 
    /// </summary>
    public class EntitlementCheckResponse
    {
        /// <summary>
        /// Entitlement status of the check
        /// </summary>
        public EntitlementStatus EntitlementStatus { get; set; }
        /// <summary>
        /// The machine registration required flag. True if the ultimate has machine registration enabled.
        /// </summary>
        public bool IsMachineRegistrationRequired { get; set; }
        /// <summary>
        /// The machine registration status if machine registration is enabled in the request, otherwise NULL
        /// </summary>
        public bool? IsMachineRegistered { get; set; }
        /// <summary>
        /// The BSI sap Id
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// The country iso
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// The message describing the result
        /// </summary>
        public string? ReasonPhrase { get; set; }
    }
}
