/*
 * Describes a service registration with the audit trail service: its name, webhook, owner contact,
 * ids and the storage type used for its records.
 */
namespace Bentley.ConnectCoreLibs.Providers.Abstractions.AuditTrailModels
{
    public class AuditTrailServiceRegistrationEntity
    {
        public string Name { get; set; }

        public string Webhook { get; set; }

        public string OwnerEmail { get; set; }

        public string GprId { get; set; }

        public string ServiceRegistrationId { get; set; }

        /// <summary>
        /// Not nullable here, unlike the record's StorageType.
        /// </summary>
        public AuditTrailServiceStorageType StorageType { get; set; }
    }
}
