using System;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the EntitlementManagerService EntitlementCheckWithRestrictions API endpoint 
    /// </summary>
    public class EntitlementCheckWithRestrictionsResponse
    {
        /// <summary>
        /// Whether or not the user is allowed to check out licenses for the given ultimate for the given product
        /// </summary>
        public bool IsAllowed { get; set; }
        /// <summary>
        /// Product master id from Select Server
        /// </summary>
        public int MasterId { get; set; }
        /// <summary>
        /// The message to display if user is not allowed
        /// </summary>
        public string ReasonPhrase { get; set; } = string.Empty;
        /// <summary>
        /// Number of licenses remaining for the request. If restictions disabled, this will just repeat the value that was passed in.
        /// </summary>
        public int AvailableCheckoutQuantity { get; set; }
        /// <summary>
        /// Max date the user can check out licenses
        /// </summary>
        public DateTime AllowedEndDate { get; set; } = DateTime.MinValue;
        /// <summary>
        /// Total number of licenses owned by the user for the given product type
        /// </summary>
        public int QuantityOwned { get; set; }
        /// <summary>
        /// If NamedUserMapping the product is provisioned in ProductProvisioningAdmin.
        /// If LicensingMode is NamedUserMapping it must be IMS Admin Entitlements, not Entitlement Admin
        /// </summary>
        public string LicensingMode { get; set; }
    }
}
