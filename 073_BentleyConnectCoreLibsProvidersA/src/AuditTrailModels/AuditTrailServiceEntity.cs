/*
 * Holds one audit record as exchanged with the audit trail service: event id, type, time and
 * source, the service registration it belongs to, optional context, organization and user ids, and
 * a free-form JSON payload in Data.
 */
using Newtonsoft.Json.Linq;
using System;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.AuditTrailModels
{
    public class AuditTrailServiceEntity
    {
        public string Id { get; set; }

        public string CloudEventsVersion { get; set; }

        public string EventType { get; set; }

        public DateTime EventTime { get; set; }

        public string Source { get; set; }

        public string ServiceRegistrationId { get; set; }

        public string GprId { get; set; }

        /// <summary>
        /// These ids and StorageType are nullable, so a record can leave them unset.
        /// </summary>
        public Guid? ContextId { get; set; }

        public Guid? UltimateRefId { get; set; }

        public Guid? UserId { get; set; }

        public AuditTrailServiceStorageType? StorageType { get; set; }

        public JObject Data { get; set; }
    }
}
