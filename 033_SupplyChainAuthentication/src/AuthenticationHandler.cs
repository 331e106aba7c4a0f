using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Http;
using SupplyChain.Authentication.ScopeProviders;
using SupplyChain.Authentication.SchemeProviders;
using SupplyChain.Authentication.TokenProviders;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication
{
    /// <summary>
    /// An implementation of a <see cref="DelegatingHandler"/> that sets the HTTP authorization header.
    /// </summary>
    public class AuthenticationHandler : DelegatingHandler
    {
        private readonly ITokenProvider m_tokenProvider;
        private readonly IScopeProvider m_scopeProvider;
        private readonly ISchemeProvider m_schemeProvider;

        /// <summary>
        /// Initializes a new instance of the <see cref="AuthenticationHandler"/> class.
        /// </summary>
        /// <param name="tokenProvider"><see cref="ITokenProvider"/> used to fetch the authentication token.</param>
        /// <param name="scopeProvider"><see cref="IScopeProvider"/> used to fetch the scope for 
        /// which the authentication token should be valid.</param>
        /// <param name="schemeProvider"><see cref="ISchemeProvider"/> used to determine the token type.</param>
        /// <remarks>
        /// Please use <see cref="Microsoft.Extensions.DependencyInjection.HttpClientBuilderExtensions.AddHttpMessageHandler(IHttpClientBuilder,System.Func{System.IServiceProvider,System.Net.Http.DelegatingHandler})"/> 
        /// for registration of the <see cref="AuthenticationHandler"/> in <see cref="HttpClient"/>s.
        /// </remarks>
        /// <example><code>
        /// <c>
        /// services.AddHttpClient&lt;ServiceClient&gt;()
        ///         .AddHttpMessageHandler(sp => new AuthenticationHandler(...));
        /// </c>
        /// </code></example>
        public AuthenticationHandler(ITokenProvider tokenProvider, IScopeProvider scopeProvider, ISchemeProvider schemeProvider)
        {
            m_tokenProvider = tokenProvider;
            m_scopeProvider = scopeProvider;
            m_schemeProvider = schemeProvider;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (request.Headers.Authorization != null)
            {
                return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
            }

            var scope = await m_scopeProvider.GetScopeAsync(request, cancellationToken).ConfigureAwait(false);

            var token = await m_tokenProvider.GetTokenAsync(scope, cancellationToken).ConfigureAwait(false);

            //if its someone elses web service, we call anonymously
            if (token == null)
            {
                return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
            }

            var scheme = m_schemeProvider.GetScheme(scope);

            request.Headers.Authorization = new AuthenticationHeaderValue(scheme, token.TokenValue);

            var response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

            if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized && m_tokenProvider is ICachingTokenProvider cachingProvider)
            {
                response.Dispose();

                token = await cachingProvider.RefreshTokenAsync(scope, request.Headers.Authorization.Parameter, cancellationToken).ConfigureAwait(false);

                request.Headers.Authorization = new AuthenticationHeaderValue(scheme, token.TokenValue);

                response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
            }

            return response;
        }
    }
}
