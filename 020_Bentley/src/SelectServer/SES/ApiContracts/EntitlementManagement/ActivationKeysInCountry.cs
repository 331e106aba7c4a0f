using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// A group of keys in a country
    /// </summary>
    public class ActivationKeysInCountry
    {
        /// <summary>
        /// The country
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// All the activation keys in a country
        /// </summary>
        public List<ActivationKeyInfo>? ActivationKeys { get; set; }
    }
}
