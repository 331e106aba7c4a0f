namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// SetProfileCountryToUsageCountryMappingSingleRequestData
    /// </summary>
    public class SetProfileCountryToUsageCountryMappingSingleRequestData
    {
        /// <summary>
        /// UltimateId
        /// </summary>
        public long UltimateId { get; set; }

        /// <summary>
        /// Profile country iso.
        /// </summary>
        public string ProfileCountryIso { get; set; }

        /// <summary>
        /// Usage country iso.
        /// </summary>
        public string UsageCountryIso { get; set; }
    }
}
