using ProtoBuf;

namespace Bentley.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Subscriber's account information with Bentley
    /// </summary>
    [ProtoContract]
    public class SubscriptionInformation
    {
        /// <summary>
        /// org SAP ID
        /// </summary>
        [ProtoMember(1)]
        public long UltimateSapId { get; set; }
        /// <summary>
        /// Country
        /// </summary>
        [ProtoMember(2)]
        public string? CountryIso { get; set; }
        /// <summary>
        /// Product license type for Select Subscription ex. SELECTCWM
        /// </summary>
        [ProtoMember(3)]
        public string? LicenseType { get; set; }
        /// <summary>
        /// Subscription Type ex. Enterprise,Premium,OneYear
        /// </summary>
        [ProtoMember(4)]
        public string? ContractType { get; set; }
        /// <summary>
        /// Subscription end date
        /// </summary>
        [ProtoMember(5)]
        public string? ContractEndDate { get; set; }
        [ProtoMember(6)]
        public bool HasCSS { get; set; }
        [ProtoMember(7)]
        public bool HasPractitioner { get; set; }
        [ProtoMember(8)]
        public bool HasContract { get; set; }
        /// <summary>
        /// Estimated date the subscribers active check out ends
        /// </summary>
        [ProtoMember(9)]
        public string? CheckoutMaxDate { get; set; }
        /// <summary>
        /// User has license to Select
        /// </summary>
        [ProtoMember(10)]
        public bool HasSelect { get; set; }
        /// <summary>
        /// Data storage tier of ProjectWise license 
        /// </summary>
        [ProtoMember(11)]
        public string? ProjectWiseTier { get; set; }
    }
}
