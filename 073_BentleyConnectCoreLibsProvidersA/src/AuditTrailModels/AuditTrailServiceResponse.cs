/*
 * One page of audit records plus a ContinuationToken for fetching the next page.
 */
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.AuditTrailModels
{
    public class AuditTrailServiceResponse
    {
        public string ContinuationToken { get; set; }

        public List<AuditTrailServiceEntity> Records { get; set; }
    }
}
