using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementAdminService
{
    /// <summary>
    /// AccessSummaryRespone
    /// </summary>
    public class AccessSummaryReport
    {
        /// <summary>
        /// Gets or sets products.
        /// </summary>
        public List<ProductAccessSummary> Products { get; set; }
    }

    /// <summary>
    /// AccessSummary
    /// </summary>
    public class ProductAccessSummary
    {
        /// <summary>
        /// Gets or sets productName.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// Gets or sets productId.
        /// </summary>
        public int ProductId { get; set; }

        /// <summary>
        /// Gets or sets featureString.
        /// </summary>
        public string FeatureString { get; set; }

        /// <summary>
        /// Gets or sets usersGranted.
        /// </summary>
        public int UsersGranted { get; set; }

        /// <summary>
        /// Gets or sets usersBlocked.
        /// </summary>
        public int UsersBlocked { get; set; }

        /// <summary>
        /// Gets or sets groupsGranted.
        /// </summary>
        public int GroupsGranted { get; set; }

        /// <summary>
        /// Gets or sets groupsBlocked.
        /// </summary>
        public int GroupsBlocked { get; set; }
    }
}
