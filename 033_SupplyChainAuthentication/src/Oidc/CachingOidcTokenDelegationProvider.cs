/*
 * Serves tokens from a distributed cache keyed per scope, falls back to the inner provider on a
 * miss, and stores the fresh token. The normal path and the refresh path share one fetch-and-store
 * step, so a refresh overwrites whatever the cache held for that key. Cache entries expire exactly
 * when the token's validity ends.
 */
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Caching.Distributed;
using SupplyChain.Authentication.TokenCacheKeyProviders;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Authentication.Oidc {
    public class CachingOidcTokenDelegationProvider : ICachingTokenProvider {
        private const string c_cacheName = "OidcToken";
        private readonly ITokenProvider m_tokenProvider;
        private readonly ITokenCacheKeyProvider m_tokenCacheKeyProvider;
        private readonly IDistributedCacheAccessor<string, AuthenticationToken> m_cache;

        public CachingOidcTokenDelegationProvider(ITokenProvider tokenProvider, ITokenCacheKeyProvider tokenCacheKeyProvider, ICacheAccessorFactory cacheAccessorFactory) {
            m_tokenCacheKeyProvider = tokenCacheKeyProvider;
            m_tokenProvider = tokenProvider;
            m_cache = cacheAccessorFactory.BuildCacheAccessor<AuthenticationToken>( c_cacheName, 20000 );
        }
        /// <summary>
        /// A null from the lookup, whether from a miss or from a stored null, triggers a fresh
        /// fetch that also rewrites the cache.
        /// </summary>
        public async Task<AuthenticationToken> GetTokenAsync( string scope, CancellationToken cancellationToken ) {
            var cacheKey = m_tokenCacheKeyProvider.GetCacheKey( scope );
            var result = await TryGetTokenFromCacheAsync( cacheKey, cancellationToken ).ConfigureAwait( false );
            return result ?? await GetTokenAndUpdateCacheAsync( scope, cacheKey, cancellationToken ).ConfigureAwait(false);
        }

        /// <summary>
        /// oldTokenValue is not used: the cache is skipped, and the token is always fetched again
        /// and written back under the same key.
        /// </summary>
        public async Task<AuthenticationToken> RefreshTokenAsync( string scope, string oldTokenValue, CancellationToken cancellationToken ) {
            var cacheKey = m_tokenCacheKeyProvider.GetCacheKey( scope );
            return await GetTokenAndUpdateCacheAsync( scope, cacheKey, cancellationToken ).ConfigureAwait( false );
        }

        private async Task<AuthenticationToken> GetTokenAndUpdateCacheAsync( string scope, string cacheKey, CancellationToken cancellationToken )
        {
            var token = await m_tokenProvider.GetTokenAsync( scope, cancellationToken ).ConfigureAwait( false );

            // No margin is taken off ValidUntil, so a token read from the cache shortly before
            // that moment can expire soon after it is returned.
            var entryOptions = new DistributedCacheEntryOptions {
                AbsoluteExpiration = token.ValidUntil
            };

            await m_cache.SetAsync( cacheKey, token, entryOptions, cancellationToken ).ConfigureAwait( false );
            return token;
        }

        private async Task<AuthenticationToken> TryGetTokenFromCacheAsync( string cacheKey, CancellationToken cancellationToken ) {
            var (success, token) = await m_cache.TryGetAsync( cacheKey, cancellationToken ).ConfigureAwait( false );
            // A failed lookup becomes null so that GetTokenAsync can fall back through its
            // null-coalescing step.
            return success ? token : null;
        }
    }
}
