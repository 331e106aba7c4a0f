using System;
using System.ComponentModel.DataAnnotations;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementQuery
{
    /// <summary>
    /// Represents the request data from the EntitlementService.GetEntitlementQueryResults API endpoint 
    /// </summary>
    public class EntitlementQueryRequestData
    {
        /// <summary>
        /// Products IDs to return
        /// </summary>
        [Required]
        public int[] ProductIds { get; set; }
        /// <summary>
        /// Date to take archived requests from
        /// </summary>
        public DateTime? UpdateDateTimeFrom { get; set; } 
        /// <summary>
        /// [Optional] Number of entries to return
        /// </summary>
        public int? Top { get; set; }
        /// <summary>
        /// [Optional] Number of entries to skip
        /// </summary>
        public int? Skip { get; set; }
    }
}
