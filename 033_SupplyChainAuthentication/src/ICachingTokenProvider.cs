/*
 * Adds a forced refresh to scoped token retrieval, which also receives the previous token value.
 */
using System.Threading;
using System.Threading.Tasks;
using SupplyChain.Authentication.TokenProviders;

namespace SupplyChain.Authentication {
    public interface ICachingTokenProvider : ITokenProvider {
        Task<AuthenticationToken> RefreshTokenAsync( string scope, string oldTokenValue, CancellationToken cancellationToken );
    }
}
