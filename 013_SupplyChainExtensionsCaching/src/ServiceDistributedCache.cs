/*
 * Wraps an IDistributedCache for one service type and adds JSON object storage on top. The byte
 * Set overloads without options apply the service's entry options; the overloads that take options
 * pass them through unchanged. Objects are serialized by SerializeValue under the shared
 * serializer settings and size limit, then written through the string extensions on this instance.
 * Reads return default(T) for a miss or for an entry that fails to deserialize. Get, refresh and
 * remove calls go straight to the inner cache.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

using Newtonsoft.Json;

using SupplyChain.Extensions.Caching.Extensions;
using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching
{
    public class ServiceDistributedCache<TService> : IServiceDistributedCache<TService>, IDistributedCache where TService : class
    {
        private readonly IDistributedCache m_distributedCache;
        /// <summary>
        /// Resolved once in the constructor, so option changes after construction are not seen by
        /// this instance.
        /// </summary>
        private readonly DistributedCacheEntryOptions m_serviceCachingOptions;
        private readonly ServiceDistributedCacheOptions m_generalOptions;
        private readonly ILogger<ServiceDistributedCache<TService>> m_logger;

        public ServiceDistributedCache(IDistributedCache distributedCache, IServiceOptions<DistributedCacheEntryOptions, TService> serviceOptions, IOptions<ServiceDistributedCacheOptions> generalOptions, ILogger<ServiceDistributedCache<TService>> logger)
        {
            m_distributedCache = distributedCache;
            // ServiceOptions looks up options named after TService and falls back to the monitor's
            // current value if that lookup gives null.
            m_serviceCachingOptions = serviceOptions.Get();
            m_generalOptions = generalOptions.Value;
            m_logger = logger;
        }

        public async Task SetObjectAsync(string key, object value, CancellationToken cancellationToken)
        {
            // Nothing is written when the value is over the size limit, and the call still
            // completes normally.
            if (SerializeValue(key, value, out var serializedValue))
            {
                // The string extension converts the JSON to UTF-8 bytes and calls back into this
                // class's own SetAsync.
                await this.SetStringAsync(key, serializedValue, cancellationToken).ConfigureAwait(false);
            }
        }

        public async Task<T> GetObjectAsync<T>(string key, CancellationToken token)
        {
            var jsonString = await this.GetStringAsync(key, token).ConfigureAwait(false);

            // A whitespace-only entry still reaches the deserializer here. An entry that fails to
            // parse is logged but left in the cache.
            if (!string.IsNullOrEmpty(jsonString))
            {
                try
                {
                    return JsonConvert.DeserializeObject<T>(jsonString, m_generalOptions.SerializerSettings);
                }
                catch (JsonSerializationException e)
                {
                    m_logger.LogWarning(e, "Failed to deserialize cache entry. Returning default value. Entry {Entry}.", jsonString);
                }
            }
            else
            {
                m_logger.LogTrace("Failed to find value for {CacheKey}", key);
            }

            // Reached for a miss or a parse failure, which callers cannot tell apart from a stored
            // default value.
            return default(T);
        }

        public async Task<string> GetOrCreateStringAsync(string key, Func<CancellationToken, Task<string>> factory, CancellationToken cancellationToken)
        {
            // Resolves to the DistributedCacheExtensions helper, passing this instance as the
            // cache and the service's entry options for the background write.
            return await this.GetOrCreateStringAsync(key, m_serviceCachingOptions, factory, m_logger, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Applies the service's entry options, as the options-free SetAsync below also does.
        /// </summary>
        public void Set(string key, byte[] value)
        {
            m_distributedCache.Set(key, value, m_serviceCachingOptions);
        }

        public async Task SetAsync(string key, byte[] value, CancellationToken token)
        {
            await m_distributedCache.SetAsync(key, value, m_serviceCachingOptions, token).ConfigureAwait(false);
        }

        public byte[] Get(string key)
        {
            return m_distributedCache.Get(key);
        }

        public async Task<byte[]> GetAsync(string key, CancellationToken token)
        {
            return await m_distributedCache.GetAsync(key, token).ConfigureAwait(false);
        }

        public void Set(string key, byte[] value, DistributedCacheEntryOptions options)
        {
            m_distributedCache.Set(key, value, options);
        }

        public async Task SetAsync(string key, byte[] value, DistributedCacheEntryOptions options, CancellationToken token)
        {
            await m_distributedCache.SetAsync(key, value, options, token).ConfigureAwait(false);
        }

        public void Refresh(string key)
        {
            m_distributedCache.Refresh(key);
        }

        public async Task RefreshAsync(string key, CancellationToken token)
        {
            await m_distributedCache.RefreshAsync(key, token).ConfigureAwait(false);
        }

        public void Remove(string key)
        {
            m_distributedCache.Remove(key);
        }

        public async Task RemoveAsync(string key, CancellationToken token)
        {
            await m_distributedCache.RemoveAsync(key, token).ConfigureAwait(false);
        }

        private bool SerializeValue(string key, object value, out string serializedValue)
        {
            // With the default settings, a reference loop throws here, before any size check.
            serializedValue = JsonConvert.SerializeObject(value, m_generalOptions.SerializerSettings);

            // A MaxSize of zero or below disables the limit. Otherwise the check is strict: with
            // the default of 16384, a 16384-character JSON is rejected and a 16383-character one
            // is accepted.
            var success = m_generalOptions.MaxSize <= 0 || serializedValue.Length < m_generalOptions.MaxSize;

            if (!success)
            {
                m_logger.LogWarning("Tried to cache object that exceeded size limit of {MaxSize}. Object size: {ActualJsonSize}.", m_generalOptions.MaxSize, serializedValue.Length);
            }
            else
            {
                m_logger.LogTrace("Caching value for key {CacheKey}", key);
            }

            return success;
        }
    }
}
