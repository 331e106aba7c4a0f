namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the CheckUltimateEntitlement SelectServerService API endpoint 
    /// </summary>
    public class CheckUltimateEntitlementResponse
    {
        /// <summary>
        /// Entitlement status of the check
        /// </summary>
        public EntitlementStatus EntitlementStatus { get; set; }
        /// <summary>
        /// Optional message containing additional information
        /// </summary>
        public string? Message { get; set; }
    }
}
