using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using SupplyChain.Authentication.SchemeProviders;
using SupplyChain.Authentication.ScopeProviders;
using SupplyChain.Authentication.TokenProviders;

namespace WSGSharp.Authentication
{
    /// <summary>
    /// The SAML token of the user signed in to the desktop client. Signing in is the client's: it hands
    /// the token in through <see cref="Token.TokenDelegate"/>. With no user signed in there is no token
    /// and requests go anonymously.
    /// </summary>
    public class SamlCurrentUserTokenProvider : ITokenProvider
    {
        public Task<SupplyChain.Authentication.AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            var token = WSGSharp.Token.CurrentUserToken(false);
            return Task.FromResult(token == null ? null : new SupplyChain.Authentication.AuthenticationToken(token, DateTime.UtcNow));
        }

        /// <summary>
        /// A message handler that adds the current user's token to each request.
        /// </summary>
        public DelegatingHandler CreateHandler()
        {
            return new SupplyChain.Authentication.AuthenticationHandler(this, new SamlScopeProvider(), new TokenSchemeProvider());
        }
    }
}
