/*
 * Uses the request's scheme, host and any non-default port as the scope, drops the path and query,
 * and makes sure the result ends with a slash.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication.ScopeProviders {
    public class SamlScopeProvider : IScopeProvider {
        public Task<string> GetScopeAsync(HttpRequestMessage req, CancellationToken cancellationToken) {
            return Task.FromResult(EnsureTrailingSlashExists(req.RequestUri.GetLeftPart( UriPartial.Authority )));
        }

        /// <summary>
        /// The authority part normally has no trailing slash, so the slash is normally appended
        /// here.
        /// </summary>
        private string EnsureTrailingSlashExists(string authority) {
            if(!authority.EndsWith("/", StringComparison.Ordinal)) {
                return authority + "/";
            }

            return authority;
        }
    }
}
