/*
 * Ignores the outgoing request and returns the scope given at construction as an already completed
 * task, so callers never wait.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.ScopeProviders {
    public class FixedScopeProvider : IScopeProvider {
        private readonly string m_scope;
        public FixedScopeProvider(string scope) {
            m_scope = scope;
        }
        public Task<string> GetScopeAsync(HttpRequestMessage req, CancellationToken cancellationToken) {
            return Task.FromResult(m_scope);
        }
    }
}
