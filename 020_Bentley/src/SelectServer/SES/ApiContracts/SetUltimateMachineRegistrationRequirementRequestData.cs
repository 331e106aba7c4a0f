using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the request data from the EntitlementService SetUltimateMachineRegistrationRequirement API endpoint 
    /// </summary>
    public class SetUltimateMachineRegistrationRequirementRequestData
    {
        /// <summary>
        /// The SAP identifier
        /// </summary>
        [Required]
        public string? UltimateSapId { get; set; }
        /// <summary>
        /// The country Iso
        /// </summary>
        [Required]
        public string? CountryIso { get; set; }
        /// <summary>
        /// The flag indicating whether all daemon product entitlement requests should enforce machine registration
        /// </summary>
        [Required]
        public bool IsMachineRegistrationRequired { get; set; }
    }
}
