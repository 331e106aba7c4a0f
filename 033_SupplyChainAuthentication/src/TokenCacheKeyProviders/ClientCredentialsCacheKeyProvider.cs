/*
 * Builds cache keys from a fixed prefix, the scope and the client id, so cached tokens are kept
 * apart per client as well as per scope.
 */
using SupplyChain.Authentication.Options;
using Microsoft.Extensions.Options;

namespace SupplyChain.Authentication.TokenCacheKeyProviders {
    public class ClientCredentialsCacheKeyProvider : ITokenCacheKeyProvider {
        private const string c_cacheKeyPrefix = "OidcCredentials:";
        private readonly OidcObjectOptions m_options;
        public ClientCredentialsCacheKeyProvider( IOptionsMonitor<OidcObjectOptions> options ) {
            m_options = options.Get( "ClientCredentialsTokenProvider" );
        }

        /// <summary>
        /// The parts are joined with no separator: scope api and id c1 give OidcCredentials:apic1.
        /// </summary>
        public string GetCacheKey( string scope ) {
            return c_cacheKeyPrefix + scope + m_options.Id;
        }
    }
}
