using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    public class DeleteLegacyGroupOverridesRequestData
    {
        /// <summary>
        /// ID of user taking responsibility for the change
        /// </summary>
        public Guid RequestingUserId { get; set; }
        public List<EntitlementAdminService.GroupAccessOverride>? GroupOverridesToDelete { get; set; }
    }
}
