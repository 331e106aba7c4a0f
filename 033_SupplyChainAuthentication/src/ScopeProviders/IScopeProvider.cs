/*
 * Derives the token scope for an outgoing HTTP request, possibly asynchronously.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.ScopeProviders {
    public interface IScopeProvider {
        Task<string> GetScopeAsync(HttpRequestMessage req, CancellationToken cancellationToken);
    }
}
