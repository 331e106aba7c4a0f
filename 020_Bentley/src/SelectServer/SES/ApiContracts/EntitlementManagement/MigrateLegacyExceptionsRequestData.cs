using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Represents a request to migration legacy group exceptions into new entitlement groups
    /// </summary>
    public class MigrateLegacyExceptionsRequestData
    {
        /// <summary>
        /// ID of the group to receive migrated exceptions
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// Ultimate whose group exceptions will be migrated
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// ID of user taking responsibility for the change
        /// </summary>
        public Guid RequestingUserId { get; set; }
    }

    public class DeleteLegacyExceptionsRequestData
    {
        /// <summary>
        /// ID of the exceptions to delete
        /// </summary>
        public Guid GroupId { get; set; }
        /// <summary>
        /// Ultimate whose group exceptions will be deleted
        /// </summary>
        public long UltimateSapId { get; set; }
        /// <summary>
        /// ID of user taking responsibility for the change
        /// </summary>
        public Guid RequestingUserId { get; set; }
    }
}
