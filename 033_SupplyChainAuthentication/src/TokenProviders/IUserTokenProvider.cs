/*
 * Returns a raw token string without taking a scope, unlike the scoped token provider.
 */
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.TokenProviders {
    public interface IUserTokenProvider {
        Task<string> GetTokenAsync(CancellationToken cancellationToken);
    }
}
