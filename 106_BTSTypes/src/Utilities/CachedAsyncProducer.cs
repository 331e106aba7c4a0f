/*
 * Caches async results per string key. A hit in the memory cache returns at once; on a miss,
 * concurrent callers for the same key share one in-flight task from the produce function, and a
 * non-null result is cached.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BTSTypes.Utilities
{
    public class CachedAsyncProducer<T> where T : class
    {
        private readonly InfoMemoryCache<T> m_memoryCache;
        private System.Func<string, Task<T>> m_produceFunc;
        private ConcurrentDictionary<string, Task<T>> m_tasks = new ConcurrentDictionary<string, Task<T>>();
        

        public CachedAsyncProducer(string cacheName, System.Func<string, Task<T>> produceFunc)
        {
            m_memoryCache = new InfoMemoryCache<T>(cacheName);
            m_produceFunc = produceFunc;
        }

        public async Task<T> GetCachedOrProduceAsync(string key)
        {
            // A null key returns null without calling the producer.
            if (key == null)
                return null;

            var cached = m_memoryCache.GetCachedValue(key);
            if (cached != null)
                return cached;

            // GetOrAdd makes later callers for a key await the stored task instead of starting
            // another produce call.
            var task = m_tasks.GetOrAdd(key, (k) => {
                return m_produceFunc.Invoke(key);
            });

            T response;
            try
            {
                response = await task.ConfigureAwait(false);

                if (response != null)
                    m_memoryCache.SetCacheValue(key, response);
            }
            finally
            {
                ((ICollection<KeyValuePair<string, Task<T>>>)m_tasks).Remove(new KeyValuePair<string, Task<T>>(key, task));
            }

            return response;
        }

        public void Invalidate(string repositoryId)
        {
            m_memoryCache.RemoveFromMemoryCache(repositoryId);

            Task<T> removedTask;
            // This guard is needed because ConcurrentDictionary throws ArgumentNullException on a
            // null key.
            if (repositoryId != null)
                m_tasks.TryRemove(repositoryId, out removedTask);
        }
    }
}
