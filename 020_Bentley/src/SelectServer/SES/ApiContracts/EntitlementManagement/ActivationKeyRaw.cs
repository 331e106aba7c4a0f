using System;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Raw Activation Keys
    /// </summary>
    public class ActivationKeyRaw
    {
        /// <summary>
        /// Unique GUID identifying the OfferId
        /// </summary>
        public string? Id { get; set; }
        /// <summary>
        /// The activation key
        /// </summary>
        public string? ActivationKey { get; set; }
        /// <summary>
        /// The BSISapId
        /// </summary>
        public long UltimateId { get; set; }
        /// <summary>
        /// The site Id
        /// </summary>
        public string? SiteId { get; set; }
        /// <summary>
        /// The key's non-user-editable name
        /// </summary>
        public string? KeyName { get; set; }
        /// <summary>
        /// The date (in UTC) when the key was created
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// The key type
        /// </summary>
        public string? KeyType { get; set; }
        /// <summary>
        /// The date at which the key was last modified
        /// </summary>
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Only for Azure keys: The date that a product has authenticated with this key.
        /// </summary>
        public DateTime? LastAccessed { get; set; }
        /// <summary>
        /// The SAP country iso
        /// </summary>
        public string? CountryIso { get; set; }
        /// <summary>
        /// The GUID of the group to which this key has been assigned, if any
        /// </summary>
        public Guid EntitlementGroupRaw { get; set; }
        /// <summary>
        /// The source of the key (LMS, SES, etc.)
        /// </summary>
        public string? Source { get; set; }
        /// <summary>
        /// The record update time.
        /// </summary>
        public DateTime RecordUpdateTime { get; set; }
        /// <summary>
        /// Whether this key has been disabled in Azure, which will require a new one to be generated
        /// </summary>
        public bool Disabled { get; set; }
        /// <summary>
        /// Whether or not this key is deleted
        /// </summary>
        public bool IsDeleted { get; set; }
        /// <summary>
        /// The date at which the key expires (if any)
        /// </summary>
        public string? ExpiryDateRaw { get; set; }
        /// <summary>
        /// For Azure keys waiting for initialization - Whether or not this is a newly-created key, ready to be initialized.
        /// </summary>
        public bool NewKey { get; set; }
    }
}
