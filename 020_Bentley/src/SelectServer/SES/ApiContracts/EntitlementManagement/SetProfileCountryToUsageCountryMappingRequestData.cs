using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// SetProfileCountryToUsageCountryMappingRequestData
    /// </summary>
    public class SetProfileCountryToUsageCountryMappingRequestData
    {
        /// <summary>
        /// UltimateId
        /// </summary>
        public long UltimateId { get; set; }

        /// <summary>
        /// Mappings between Profile and Usage country.
        /// </summary>
        public IEnumerable<ProfileCountryToUsageCountry> profileCountryToUsageCountryMappings { get; set; }
    }
}
