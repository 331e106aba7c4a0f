using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Represents a request to delete a profile country to usage country mapping
    /// </summary>
    public class DeleteProfileCountryToUsageCountryMappingRequestData
    {
        /// <summary>
        /// The ultimate ID
        /// </summary>
        public long UltimateId { get; set; }
        /// <summary>
        /// The list of profile country ISOs to delete
        /// </summary>
        public List<string>? ProfileCountryISOs { get; set; }
    }
}
