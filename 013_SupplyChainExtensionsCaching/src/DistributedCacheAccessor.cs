/*
 * Reads and writes typed values in a distributed cache as JSON strings, under upper-cased keys of
 * the form NAME_ID. Reads return a success flag with the value, treat a blank entry as a miss, and
 * delete entries that fail to deserialize. Writes drop values whose JSON is longer than the set
 * limit. They use either the accessor's default entry options or options given per call. The two
 * protected virtual methods wrap the cache's string get and set calls, so subclasses can replace
 * them.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Logging;

using Newtonsoft.Json;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching
{
    public class DistributedCacheAccessor<TKey, TValue> : IDistributedCacheAccessor<TKey, TValue>
    {
        private readonly string m_name;
        private readonly Func<TKey, string> m_identificationStringBuilder;
        private readonly IDistributedCache m_cache;
        private readonly DistributedCacheEntryOptions m_cacheOptions;
        private readonly ILogger m_logger;
        /// <summary>
        /// Compared against the character count of the serialized JSON string.
        /// </summary>
        private readonly int m_maxJsonLength;

        public DistributedCacheAccessor(string name, int maxJsonLength, Func<TKey, string> identificationStringBuilder, IDistributedCache cache, DistributedCacheEntryOptions options, ILogger logger)
        {
            m_name = name;
            m_identificationStringBuilder = identificationStringBuilder;
            m_cache = cache;
            m_cacheOptions = options;
            m_logger = logger;

            m_maxJsonLength = maxJsonLength;
        }

        protected virtual async Task<string> GetStringFromCacheAsyncInner(string key, CancellationToken token)
        {
            return await m_cache.GetStringAsync(key, token).ConfigureAwait(false);
        }

        protected virtual async Task SetStringToCacheAsyncInner(string key, string jsonValue, DistributedCacheEntryOptions options, CancellationToken token)
        {
            await m_cache.SetStringAsync(key, jsonValue, options, token).ConfigureAwait(false);
        }

        public async Task<(bool success, TValue value)>  TryGetAsync(TKey identifier, CancellationToken cancellationToken)
        {
            using (m_logger.BeginScope("Cache " + m_name))
            {
                var key = BuildCacheKey(identifier);

                m_logger.LogDebug("Getting value for key {CacheKey}", key);

                var storedJson = await GetStringFromCacheAsyncInner(key, cancellationToken).ConfigureAwait(false);

                // A missing entry (null) and an empty or whitespace-only string are both reported
                // as a miss with default(TValue).
                if (string.IsNullOrWhiteSpace(storedJson))
                {
                    m_logger.LogDebug("Failed to find value for key " + key);
                    return (false, default(TValue));
                }

                m_logger.LogDebug("Found value for key {CacheCkey}", key);

                try
                {
                    var value = JsonConvert.DeserializeObject<TValue>(storedJson);
                    return (true, value);
                }
                catch (JsonSerializationException e)
                {
                    // The unreadable entry is logged and then removed, so the next read of this
                    // key is a plain miss instead of another parse failure.
                    m_logger.LogWarning(e, "Failed to parse cache entry. Entry {StoredJson}.", storedJson);

                    //Attempt to delete faulting cache entry
                    await m_cache.RemoveAsync(key, cancellationToken).ConfigureAwait(false);

                    return (false, default(TValue));
                }
            }
        }

        /// <summary>
        /// Uses the entry options captured when the accessor was built.
        /// </summary>
        public Task SetAsync(TKey identifier, TValue value, CancellationToken cancellationToken)
        {
            return SetInternalAsync(identifier, value, m_cacheOptions, cancellationToken);
        }

        public Task SetAsync(TKey identifier, TValue value, DistributedCacheEntryOptions options, CancellationToken cancellationToken)
        {
            return SetInternalAsync(identifier, value, options, cancellationToken);
        }

        private async Task SetInternalAsync(TKey identifier, TValue value, DistributedCacheEntryOptions options, CancellationToken cancellationToken)
        {
            using (m_logger.BeginScope("Cache " + m_name))
            {
                var key = BuildCacheKey(identifier);

                // Built on each call; ReferenceLoopHandling.Error makes a self-referencing value
                // throw instead of being cached.
                var serializerSettings = new JsonSerializerSettings()
                {
                    MaxDepth = 1,
                    ReferenceLoopHandling = ReferenceLoopHandling.Error
                };

                var json = JsonConvert.SerializeObject(value, serializerSettings);

                var jsonLength = json.Length;

                // A value exactly at the limit is still stored. With a limit of 100, a
                // 101-character JSON is skipped with a warning and no exception, and the returned
                // task completes normally.
                if (jsonLength > m_maxJsonLength)
                {
                    m_logger.LogWarning("Tried to cache object that exceeded size limit of {MaxJsonSize} in cache {CacheName}. Object size: {ActualJsonSize}.", m_maxJsonLength, m_name, jsonLength);
                    return;
                }

                // Logged before the write, so the message appears even if the write then fails.
                m_logger.LogDebug("Cached value for key {CacheKey}", key);

                await SetStringToCacheAsyncInner(key, json, options, cancellationToken).ConfigureAwait(false);
            }
        }

        public string BuildCacheKey(TKey identifier)
        {
            // With name "Orders" and identifier text "ab1", the key is "ORDERS_AB1". Upper-casing
            // maps identifiers that differ only by letter case to the same entry.
            return (m_name + "_" + m_identificationStringBuilder(identifier)).ToUpperInvariant();
        }
    }
}
