using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Request data used in <see cref="IEntitlementManagementService.SetExpiryDate"/>.
    /// </summary>
    public class SetExpiryDateRequestData
    {
        /// <summary>
        /// The key
        /// </summary>
        public string ActivationKey;

        /// <summary>
        /// The new expiry date, null for no expiration.
        /// </summary>
        public DateTime? ExpiryDate;
    }
}
