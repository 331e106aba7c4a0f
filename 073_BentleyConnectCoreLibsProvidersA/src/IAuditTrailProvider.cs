/*
 * Contract for the audit trail service: register a service and look up its registration id, write
 * single records, and read records back page by page, filtered by a property path and value from a
 * start time.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.AuditTrailModels;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IAuditTrailProvider
    {
        /// <summary>
        /// These four flags are plain settable options; how they change logging and failure
        /// handling is up to the implementation.
        /// </summary>
        bool LogBeforeRequest { get; set; }

        bool LogOnFailure { get; set; }

        bool LogAfterRequest { get; set; }

        bool SilentFailures { get; set; }
        
        /// <summary>
        /// continuationToken defaults to null for a first call; later calls pass the token from the
        /// previous AuditTrailServiceResponse.
        /// </summary>
        Task<AuditTrailServiceResponse> GetAuditRecordsAsync(string serviceRegistrationId, string propertyPath, string propertyValue, DateTime fromTimeStamp, int take, string continuationToken = null);

        Task<HttpResponseMessage> CreateAuditRecordAsync(AuditTrailServiceEntity auditTrailServiceEntity);

        Task<string> GetServiceRegistrationIdAsync(string serviceName);

        Task<AuditTrailServiceRegistrationEntity> CreateServiceAsync(AuditTrailServiceRegistrationEntity auditTrailServiceRegistrationEntity);
    }
}
