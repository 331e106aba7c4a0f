/*
 * One row of entitlement query results, linking an ultimate, a country, a principal and a product
 * with subscription end and update timestamps.
 */
using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementQuery
{
    /// <summary>
    /// Entitlement information entry
    /// </summary>
    public class EntitlementQueryEntry
    {
        public string? RowId { get; set; }
        /// <summary>
        /// The ids here, including the SAP and product ids, are strings, unlike the numeric ids in
        /// the other contracts.
        /// </summary>
        public string? UltimateSAPId { get; set; }
        public string? UltimateCountryId { get; set; }
        public string? CountryISO { get; set; }
        public string? PrincipalId { get; set; }
        public string? SecurableId { get; set; }
        public string? ProductId { get; set; }
        public string? ProductName { get; set; }
        public string? FeatureString { get; set; }
        public DateTime SubscriptionEndDateTime { get; set; }
        public string? UltimateName { get; set; }
        /// <summary>
        /// Active is text, while IsDeleted is a bool.
        /// </summary>
        public string? Active { get; set; }
        public bool IsDeleted { get; set; }
        public DateTime UpdateDateTime { get; set; }
    }
}
