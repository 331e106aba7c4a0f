using IdentityModel.Client;
using Microsoft.Extensions.Options;
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Messages;
using SupplyChain.Authentication.Options;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.TokenProviders
{
    /// <summary>
    /// A provider using OIDC token delegation.
    /// </summary>
    public class OidcTokenDelegationProvider : ITokenProvider
    {
        private readonly HttpClient m_client;
        private readonly IUserTokenProvider m_userTokenProvider;
        private readonly IDiscoveryCache m_discoveryCache;
        private readonly OidcObjectOptions m_options;
        private readonly IDateTimeProvider m_dateTimeProvider;

        /// <summary>
        /// Initializes a new instance of the <see cref="OidcTokenDelegationProvider"/> class.
        /// </summary>
        /// <param name="client">The http client.</param>
        /// <param name="userTokenProvider">The provider used for retrieving user tokens.</param>
        /// <param name="discoveryCache">The discovery cache used for finding token endpoints etc.</param>
        /// <param name="optionsMonitor">Options for configuring the OIDC client options.</param>
        public OidcTokenDelegationProvider(HttpClient client, IUserTokenProvider userTokenProvider, IDiscoveryCache discoveryCache,
            IOptionsMonitor<OidcObjectOptions> optionsMonitor, IDateTimeProvider dateTimeProvider)
        {
            m_client = client;
            m_userTokenProvider = userTokenProvider;
            m_discoveryCache = discoveryCache;
            m_options = optionsMonitor.Get("OidcTokenDelegationProvider");
            m_dateTimeProvider = dateTimeProvider;
        }

        /// <summary>
        /// Retrieves a user and app token for the specified scope.
        /// </summary>
        public async Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            // getting input token for delegating
            var currentToken = await m_userTokenProvider.GetTokenAsync(cancellationToken).ConfigureAwait(false);

            var disco = await m_discoveryCache.GetAsync().ConfigureAwait(false);

            var request = new AssertionRequest
            {
                Address = disco.TokenEndpoint,
                ClientId = m_options.Id,
                ClientSecret = m_options.Secret,
                GrantType = "urn:ietf:params:oauth:grant-type:jwt-bearer",
                Assertion = currentToken,
                Scope = scope
            };
            var response = await HttpClientTokenRequestExtensions.RequestAssertionAsync(m_client, request, cancellationToken).ConfigureAwait(false);

            if (response.IsError)
            {
                throw new TokenResponseException(response.Error, response.Exception);
            }

            return new AuthenticationToken(response.AccessToken, m_dateTimeProvider.UtcNow + TimeSpan.FromSeconds(response.ExpiresIn));
        }
    }
}
