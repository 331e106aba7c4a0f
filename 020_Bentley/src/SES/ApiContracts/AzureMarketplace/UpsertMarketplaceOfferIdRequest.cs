/*
 * Input for creating, updating or flagging as deleted a marketplace offer id mapped to a material
 * id; MarketplaceOfferIdResponse returns these fields with audit data added.
 */
using System;
using System.Runtime.Serialization;

namespace Bentley.SES.ApiContracts.AzureMarketplace
{
    public class UpsertMarketplaceOfferIdRequest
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
    }
}
