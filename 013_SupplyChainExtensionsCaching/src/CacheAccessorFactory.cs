/*
 * Builds DistributedCacheAccessor instances that all share the one injected IDistributedCache.
 * Each accessor gets the named entry options for its cache name and a logger typed to the
 * accessor. The three overloads differ only in how a key becomes a string: string keys pass
 * through unchanged, value-type keys use ToString, and any other key type needs a caller-supplied
 * function. Options are read once at build time, so later options changes do not reach an accessor
 * already built.
 */
using System;

using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching
{
    public class CacheAccessorFactory : ICacheAccessorFactory
    {
        private readonly IDistributedCache m_cache;
        private readonly IOptionsMonitor<DistributedCacheEntryOptions> m_optionsMonitor;
        private readonly ILogger<CacheAccessorFactory> m_logger;

        private readonly ILoggerFactory m_loggerFactory;

        public CacheAccessorFactory(IDistributedCache cache, IOptionsMonitor<DistributedCacheEntryOptions> optionsMonitor, ILoggerFactory loggerFactory, ILogger<CacheAccessorFactory> logger)
        {
            m_cache = cache;
            m_optionsMonitor = optionsMonitor;
            m_logger = logger;
            m_loggerFactory = loggerFactory;
        }

        public IDistributedCacheAccessor<string, TValue> BuildCacheAccessor<TValue>(string name, int maxEntrySizeInBytes)
        {
            // Named options lookup by cache name. The same name also prefixes every key the
            // accessor builds.
            var options = m_optionsMonitor.Get(name);

            var logger = m_loggerFactory.CreateLogger<DistributedCacheAccessor<string, TValue>>();

            return new DistributedCacheAccessor<string, TValue>(name, maxEntrySizeInBytes, k => k, m_cache, options, logger);
        }

        /// <summary>
        /// The struct constraint lets overload resolution pick this version for value-type keys,
        /// whose ToString output becomes the key text; for example, an int 42 gives "42".
        /// </summary>
        public IDistributedCacheAccessor<TKey, TValue> BuildCacheAccessor<TKey, TValue>(string name, int maxEntrySizeInBytes) where TKey : struct
        {
            var options = m_optionsMonitor.Get(name);

            var logger = m_loggerFactory.CreateLogger<DistributedCacheAccessor<TKey, TValue>>();

            return new DistributedCacheAccessor<TKey, TValue>(name, maxEntrySizeInBytes, k => k.ToString(), m_cache, options, logger);
        }

        public IDistributedCacheAccessor<TKey, TValue> BuildCacheAccessor<TKey, TValue>(string name, int maxEntrySizeInBytes, Func<TKey, string> identificationStringBuilder)
        {
            // A null builder is rejected here because the accessor calls it on every get and set
            // to build the key.
            if (identificationStringBuilder == null)
                throw new ArgumentException($"An identification string builder function must be passed in, if the identificator is not a string or value type. Current identificator type: {typeof(TKey).FullName}.");

            var options = m_optionsMonitor.Get(name);

            var logger = m_loggerFactory.CreateLogger<DistributedCacheAccessor<TKey, TValue>>();

            return new DistributedCacheAccessor<TKey, TValue>(name, maxEntrySizeInBytes, identificationStringBuilder, m_cache, options, logger);
        }
    }
}
