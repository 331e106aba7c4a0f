using Microsoft.Extensions.Options;
using Microsoft.IdentityModel.Tokens;
using SupplyChain.Authentication.Messages;
using SupplyChain.Authentication.Options;
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.TokenProviders
{
    /// <summary>
    /// A token provider that fetches an authentication token from IMS.
    /// </summary>
    public class ServiceIdentityImsTokenProvider : ITokenProvider
    {
        private readonly HttpClient m_client;
        private readonly ImsTokenProviderOptions m_options;
        private readonly SecurityTokenHandler m_securityTokenHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="ServiceIdentityImsTokenProvider"/> class.
        /// </summary>
        /// <param name="client">The http client.</param>
        /// <param name="securityTokenHandler">The security token handler.</param>
        /// <param name="options">Options for configuring the provider.</param>
        public ServiceIdentityImsTokenProvider(HttpClient client, SecurityTokenHandler securityTokenHandler, IOptions<ImsTokenProviderOptions> options)
        {
            m_client = client;
            m_securityTokenHandler = securityTokenHandler;
            m_options = options.Value;
        }

        /// <summary>
        /// Gets an IMS SAML token.
        /// </summary>
        /// <param name="scope">The scope for which the token should be valid.</param>
        /// <param name="cancellationToken">Cancellation token to cancel the request.</param>
        /// <returns>The authentication token.</returns>
        public async Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            var request = new ActiveStsRequest
            {
                Username = m_options.Username,
                Password = m_options.Password,
                AppliesTo = new Uri(scope),
                Lifetime = m_options.TokenLifetime,
            };

            var response = await HttpClientTokenRequestExtensions.RequestImsCredentialsTokenAsync(m_client, request, cancellationToken).ConfigureAwait(false);

            var validTo = m_securityTokenHandler.ReadToken(response).ValidTo;
            return new AuthenticationToken(Convert.ToBase64String(Encoding.UTF8.GetBytes(response)), validTo);
        }
    }
}
