namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the EntitlementService.GetLicensingModeForActivationKey API endpoint 
    /// </summary>
    public class LicensingModeResponse
    {
        /// <summary>
        /// Activation key license status
        /// </summary>
        public ActivationKeyStatus ActivationKeyStatus {get; set;}
        /// <summary>
        /// LicensingMode value in the Product Catalog, Namedusermapping or Entitlementsystem
        /// </summary>
        public string? LicensingMode { get; set; }
    }
}
