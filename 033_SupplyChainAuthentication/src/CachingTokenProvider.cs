using Microsoft.Extensions.Caching.Distributed;
using SupplyChain.Authentication.Internal;
using SupplyChain.Authentication.Options;
using SupplyChain.Authentication.TokenCacheKeyProviders;
using SupplyChain.Authentication.TokenProviders;
using SupplyChain.Extensions.Caching.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace SupplyChain.Authentication
{
    /// <summary>
    /// A caching token provider.
    /// </summary>
    /// <remarks>
    /// This class is thread safe.
    /// </remarks>
    public class CachingTokenProvider : ICachingTokenProvider, ITokenProvider, IDisposable
    {
        private readonly ITokenProvider m_tokenProvider;
        private readonly IDistributedCacheAccessor<string, AuthenticationToken> m_cache;
        private readonly SemaphoreSlim m_semaphore = new SemaphoreSlim(1, 1);
        private readonly CachingTokenProviderOptions m_options;
        private readonly IDateTimeProvider m_dateTimeProvider;
        private const string c_cacheName = "authToken";
        private readonly ITokenCacheKeyProvider m_tokenCacheKeyProvider;
        private bool m_disposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachingTokenProvider"/> class.
        /// </summary>
        /// <param name="tokenProvider">Token provider for the actual retrieval of an authentication token.</param>
        /// <param name="tokenCacheKeyProvider">The key provider used for caching.</param>
        /// <param name="cacheAccessorFactory">The factory used to build cache.</param>
        /// <param name="options">The caching options.</param>
        /// <param name="dateTimeProvider">The date time provider.</param>
        public CachingTokenProvider(ITokenProvider tokenProvider, ITokenCacheKeyProvider tokenCacheKeyProvider,
            ICacheAccessorFactory cacheAccessorFactory, CachingTokenProviderOptions options, IDateTimeProvider dateTimeProvider)
        {
            m_tokenProvider = tokenProvider;
            m_tokenCacheKeyProvider = tokenCacheKeyProvider;
            m_options = options;
            m_cache = cacheAccessorFactory.BuildCacheAccessor<AuthenticationToken>(c_cacheName, 20000);
            m_dateTimeProvider = dateTimeProvider;
        }

        /// <summary>
        /// Gets a token.
        /// </summary>
        /// <param name="scope">The scope for which the token should be valid. Cannot by <c>null</c> or empty.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        /// <returns>A task with token. Can be <c>null</c> if the user is not logged in.</returns>
        public async Task<AuthenticationToken> GetTokenAsync(string scope, CancellationToken cancellationToken)
        {
            if (string.IsNullOrEmpty(scope))
            {
                throw new ArgumentNullException(nameof(scope));
            }

            var token = await TryGetTokenFromCacheAsync(scope, cancellationToken).ConfigureAwait(false);

            if (token is null)
            {
                token = await GetTokenAndUpdateCacheAsync(scope, t => t == null, cancellationToken).ConfigureAwait(false);
            }

            return token;
        }

        /// <summary>
        /// Refreshes an expired token.
        /// </summary>
        /// <param name="scope">The scope for which the token should be valid. Cannot by <c>null</c> or empty.</param>
        /// <param name="oldTokenValue">expired token in a string format. If it has been refreshed in the meantime - it will not be called to refresh again</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        /// <returns>A task with a refreshed token.</returns>
        public async Task<AuthenticationToken> RefreshTokenAsync(string scope, string oldTokenValue, CancellationToken cancellationToken)
        {
            if (string.IsNullOrEmpty(scope))
            {
                throw new ArgumentNullException(nameof(scope));
            }

            return await GetTokenAndUpdateCacheAsync(scope, token => token == null || token.TokenValue.Equals(oldTokenValue, StringComparison.Ordinal),
                cancellationToken).ConfigureAwait(false);
        }

        private async Task<AuthenticationToken> GetTokenAndUpdateCacheAsync(string scope, Func<AuthenticationToken, bool> refreshCondition, CancellationToken cancellationToken)
        {
            await m_semaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
            AuthenticationToken token;
            try
            {
                token = await TryGetTokenFromCacheAsync(scope, cancellationToken).ConfigureAwait(false);

                if (refreshCondition(token))
                {
                    token = await m_tokenProvider.GetTokenAsync(scope, cancellationToken).ConfigureAwait(false);
                    await SetTokenToCacheAsync(scope, token, cancellationToken).ConfigureAwait(false);
                }
            }
            finally
            {
                m_semaphore.Release();
            }

            return token;
        }

        private async Task SetTokenToCacheAsync(string scope, AuthenticationToken token, CancellationToken cancellationToken)
        {
            if (token is null || token.ValidUntil - m_options.CachingBuffer <= m_dateTimeProvider.UtcNow)
            {
                // no point in storing expired or about to expire token
                return;
            }

            var key = m_tokenCacheKeyProvider.GetCacheKey(scope);
            var opts = new DistributedCacheEntryOptions
            {
                AbsoluteExpiration = token.ValidUntil - m_options.CachingBuffer
            };

            await m_cache.SetAsync(key, token, opts, cancellationToken).ConfigureAwait(false);
        }

        private async Task<AuthenticationToken> TryGetTokenFromCacheAsync(string scope, CancellationToken cancellationToken)
        {
            var key = m_tokenCacheKeyProvider.GetCacheKey(scope);

            var (cached, token) = await m_cache.TryGetAsync(key, cancellationToken).ConfigureAwait(false);

            return cached ? token : null;
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (!m_disposed)
                {
                    m_disposed = true;
                    m_semaphore.Dispose();
                }
            }
        }
    }
}
