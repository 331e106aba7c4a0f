using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// ContextLicenseListResponse is the response model that includes one page of the list of ContextLicenseInfos and the total count information.
    /// </summary>
    public class ContextLicenseListResponse
    {
        /// <summary>
        /// Gets or sets the total count of objects available from server.
        /// </summary>
        public int Count { get; set; }

        /// <summary>
        /// Gets or sets context license list object.
        /// </summary>
        public List<ContextLicense> Results { get; set; }
    }
}
