/*
 * Carries a marketplace offer record back to callers. It repeats the six fields of
 * UpsertMarketplaceOfferIdRequest and adds the material description, plus who last changed the
 * record and when.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.SES.ApiContracts.AzureMarketplace
{
    public class MarketplaceOfferIdResponse
    {
        [DataMember]
        public string? OfferId { get; set; }

        [DataMember]
        public string? MaterialId { get; set; }

        [DataMember]
        public bool IsDeleted { get; set; }

        [DataMember]
        public string? Description { get; set; }

        [DataMember]
        public Guid RequestedBy { get; set; }

        [DataMember]
        public string? MarketplaceListingUrl { get; set; }

        [DataMember]
        public string? MaterialDescription { get; set; }

        [DataMember]
        public Guid LastUpdatedBy { get; set; }

        /// <summary>
        /// This property is not nullable, so an unset value serializes as DateTime.MinValue.
        /// </summary>
        [DataMember]
        public DateTime LastUpdated { get; set; }
    }
}
