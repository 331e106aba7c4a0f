using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Used for groupping activation keys by SAP country ISO
    /// </summary>
    public class ActivationKeysGroupedByCountryReponse
    {
        /// <summary>
        /// A list of country->key mappings
        /// </summary>
        public List<ActivationKeysInCountry> ActivationKeyCountryGroups { get; set; } = new();
    }
}
