/*
 * Adapts the shared caching provider to one concrete inner token provider type and adds no
 * behaviour of its own.
 */
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Options;
using SupplyChain.Authentication.TokenCacheKeyProviders;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Authentication.CachingTokenProviders {
    public class CachingImsTokenProvider<TProvider> : CachingTokenProvider where TProvider : ITokenProvider {
        /// <summary>
        /// Options come from a source typed by this closed generic class, so each TProvider can be
        /// given its own caching settings.
        /// </summary>
        public CachingImsTokenProvider(TProvider tokenProvider, ITokenCacheKeyProvider tokenCacheKeyProvider,
            ICacheAccessorFactory cacheAccessorFactory, IServiceOptions<CachingTokenProviderOptions, CachingImsTokenProvider<TProvider>> options,
            IDateTimeProvider dateTimeProvider)
            : base(tokenProvider, tokenCacheKeyProvider, cacheAccessorFactory, options.Get(), dateTimeProvider) {
        }
    }
}
