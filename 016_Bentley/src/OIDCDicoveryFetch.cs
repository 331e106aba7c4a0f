using System;
using System.Net.Http;
using System.Threading.Tasks;
using IdentityModel.Client;

namespace Bentley
{
    internal partial class OIDCDicovery
    {
        /// <summary>
        /// Reads the authority's discovery document; the issuer name is not checked where another issuer is allowed, and
        /// the alternative endpoints may lie outside the authority. Null where it cannot be had.
        /// </summary>
        private async Task<DiscoveryDocumentResponse> FetchAsync()
        {
            var client = new HttpClient();
            client.Timeout = new TimeSpan(0, 0, 60);
            var request = new DiscoveryDocumentRequest
            {
                Address = m_authority,
                Policy = new DiscoveryPolicy { ValidateIssuerName = !m_alterantiveIssuer }
            };
            if (m_alternativeEndpoints != null)
                request.Policy.AdditionalEndpointBaseAddresses = m_alternativeEndpoints;
            DiscoveryDocumentResponse response = await client.GetDiscoveryDocumentAsync(request);
            return response.IsError ? null : response;
        }
    }
}
