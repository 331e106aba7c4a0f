/*
 * Obtains an authentication token for a scope; the caching providers wrap implementations of it.
 */
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.TokenProviders {
    public interface ITokenProvider {
        Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken);
    }
}
