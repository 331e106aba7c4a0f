/*
 * Input for inserting or updating one marketplace site under an ultimate. The matching response
 * echoes these fields and adds the insert time and an internal Guid for the ultimate.
 */
using System;

namespace Bentley.SES.ApiContracts.AzureMarketplace
{
    public class UpsertAzureMarketplaceSiteRequest
    {
        /// <summary>
        /// The id is nullable, so a request may omit it.
        /// </summary>
        public long? SiteId { get; set; }

        public string? UltimateId { get; set; }

        public string? CountryIso { get; set; }

        public string? UltimateName { get; set; }

        /// <summary>
        /// OnHold and IsBentley are nullable integers, not booleans, so any integer value passes
        /// through unchecked here.
        /// </summary>
        public int? OnHold { get; set; }

        public DateTime? HoldEndDate { get; set; }
        
        public string? CommercialProgram { get; set; }

        public int? IsBentley { get; set; }

        public string? HasCSS { get; set; }

        public string? QTLBlockThroughPeriod { get; set; }

        public string? SalesOU { get; set; }

        public string? Address1 { get; set; }

        public string? Address2 { get; set; }

        public string? City { get; set; }

        public string? State { get; set; }

        public string? CountryCode { get; set; }

        public string? Postcode { get; set; }

        public bool IsDeleted { get; set; }

        public Guid InsertedBy { get; set; }
        public Guid TenantId { get; set; }
    }
}
