using System;

namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// AssignContextToLicenseRequestData is an util data model for SES business logic to operate assignment.
    /// </summary>
    public class AssignContextToLicenseRequestData
    {
        /// <summary>
        /// Gets or sets context_id.
        /// </summary>
        public Guid? ContextId { get; set; }

        /// <summary>
        /// Gets or sets license_id.
        /// </summary>
        public Guid LicenseId { get; set; }
    }
}
