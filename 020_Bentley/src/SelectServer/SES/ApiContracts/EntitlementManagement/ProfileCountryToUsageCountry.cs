/*
 * Maps a profile country to the usage country it resolves to; DataAnnotations validation rejects a
 * null, empty or whitespace-only value in either field.
 */
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    [DataContract]
    public class ProfileCountryToUsageCountry
    {
        [DataMember]
        [Required]
        public string? ProfileCountryIso { get; set; }

        [DataMember]
        [Required]
        public string? UsageCountryIso { get; set; }
    }
}
