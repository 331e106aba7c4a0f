using ProtoBuf;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Available entitlement
    /// </summary>
    [ProtoContract]
    public class AvailableEntitlement
    {
        /// <summary>
        /// Product
        /// </summary>
        [ProtoMember(1)]
        public ProductFull? Product { get; set; }
        /// <summary>
        /// Quantity
        /// </summary>
        [ProtoMember(2)]
        public int? Quantity { get; set; }
        /// <summary>
        /// Total number of licenses owned, regardless of available quantity. It can be less than Quantity.
        /// </summary>
        [ProtoMember(3)]
        public int? QuantityOwned { get; set; }
        /// <summary>
        /// Licensing mode as per Product Catalog, e.g. NamedUserMapping | EntitlementAdmin | IMSAdminBridge | ApiCountLicenses
        /// </summary>
        [ProtoMember(4)]
        public string? LicensingMode { get; set; }
        /// <summary>
        /// The country iso
        /// </summary>
        [ProtoMember(5)]
        public string? CountryIso { get; set; }
        /// <summary>
        /// The checkout maximum date
        /// </summary>
        [ProtoMember(6)]
        public string? CheckoutMaxDate { get; set; }
    }
}
