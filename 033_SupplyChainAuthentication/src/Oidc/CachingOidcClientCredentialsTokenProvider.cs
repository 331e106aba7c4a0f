/*
 * Binds the shared caching provider to the caching options registered under its own name.
 */
using Microsoft.Extensions.Options;
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Options;
using SupplyChain.Authentication.TokenCacheKeyProviders;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Authentication.Oidc {
    public class CachingOidcClientCredentialsTokenProvider : CachingTokenProvider {
        /// <summary>
        /// The named options are read once here and passed to the base, so they must be registered
        /// under exactly this name string.
        /// </summary>
        public CachingOidcClientCredentialsTokenProvider(ITokenProvider tokenProvider, ITokenCacheKeyProvider tokenCacheKeyProvider, ICacheAccessorFactory cacheAccessorFactory, IOptionsMonitor<CachingTokenProviderOptions> options, IDateTimeProvider dateTimeProvider) : base( tokenProvider, tokenCacheKeyProvider, cacheAccessorFactory, options.Get( "CachingOidcClientCredentialsTokenProvider" ), dateTimeProvider ) {
        }
    }
}
