/*
 * Fetches OAuth client-credentials access tokens for a scope and does no caching itself. It looks
 * up the token endpoint through the discovery cache and posts the client id and secret from the
 * options named "ClientCredentialsTokenProvider". It then turns the reply into an
 * AuthenticationToken with an absolute expiry. ServiceCollectionServiceExtensions wraps it in
 * CachingOidcClientCredentialsTokenProvider.
 */
using IdentityModel.Client;
using Microsoft.Extensions.Options;
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Options;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.TokenProviders
{
    /// <summary>
    /// A provider for client credentials tokens
    /// </summary>
    public class ClientCredentialsTokenProvider : ITokenProvider
    {
        private readonly IDiscoveryCache m_discovery;
        private readonly IDateTimeProvider m_dateTimeProvider;
        private readonly OidcObjectOptions m_clientCredentials;
        private readonly HttpClient m_client;

        public ClientCredentialsTokenProvider(HttpClient client, IDiscoveryCache discovery, IOptionsMonitor<OidcObjectOptions> optionsMonitor,
            IDateTimeProvider dateTimeProvider)
        {
            m_client = client;
            m_discovery = discovery;
            // The named options are read once here, so later changes to them do not reach this
            // instance.
            m_clientCredentials = optionsMonitor.Get("ClientCredentialsTokenProvider");
            m_dateTimeProvider = dateTimeProvider;
        }

        /// <summary>
        /// Gets a client credentials token
        /// </summary>
        /// <param name="scope">The scope for which the token should be valid</param>
        /// <param name="cancellationToken">Cancellation token to cancel the request</param>
        /// <returns>the authentication token</returns>
        public async Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            var disco = await m_discovery.GetAsync().ConfigureAwait(false);

            using (var request = new ClientCredentialsTokenRequest
            {
                Address = disco.TokenEndpoint,
                ClientId = m_clientCredentials.Id,
                ClientSecret = m_clientCredentials.Secret,
                Scope = scope
            })
            {
                var response = await m_client.RequestClientCredentialsTokenAsync(request, cancellationToken).ConfigureAwait(false);
                if (response.IsError)
                {
                    // A failed token response surfaces as TokenResponseException, carrying the
                    // error text and any underlying exception.
                    throw new TokenResponseException(response.Error, response.Exception);
                }

                // ExpiresIn is relative, so it is added to the current UTC time: 10:00:00 plus
                // 3600 seconds gives ValidUntil 11:00:00.
                return new AuthenticationToken(response.AccessToken, m_dateTimeProvider.UtcNow + TimeSpan.FromSeconds(response.ExpiresIn));
            }
        }
    }
}
