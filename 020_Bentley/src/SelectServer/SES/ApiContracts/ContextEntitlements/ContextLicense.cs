using System;

namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// This model includes product info and context info.
    /// </summary>
    public class ContextLicense
    {
        /// <summary>
        /// Gets or sets product_id.
        /// </summary>
        public int ProductId { get; set; }

        /// <summary>
        /// Gets or sets featureString.
        /// </summary>
        public string FeatureString { get; set; }

        /// <summary>
        /// Gets or sets product_name.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// Gets or sets license_id.
        /// </summary>
        public Guid LicenseId { get; set; }

        /// <summary>
        /// Gets or sets context_id.
        /// </summary>
        public Guid? AssignedContextId { get; set; }

        /// <summary>
        /// Gets or sets expire_date.
        /// </summary>
        public DateTimeOffset ExpirationDate { get; set; }

        /// <summary>
        /// Gets or sets content_group.
        /// </summary>
        public string ContextGroup { get; set; }

        /// <summary>
        /// Gets or sets material_id.
        /// </summary>
        public string MaterialId { get; set; }

        /// <summary>
        /// Gets or sets material_description.
        /// </summary>
        public string MaterialDescription { get; set; }
    }
}
