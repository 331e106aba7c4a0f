/*
 * Synchronous memoizers over InfoMemoryCache: each looks up the key, and on a miss calls the
 * produce function and caches a non-null result. The two-type-parameter form derives the string
 * cache key from its input through a key function.
 */
using System;

namespace BTSTypes.Utilities
{
    public class CachedProducer<T> where T : class
    {
        private readonly InfoMemoryCache<T> m_memoryCache;
        private Func<string, T> m_produceFunc;

        public CachedProducer(string cacheName, Func<string, T> produceFunc)
        {
            m_memoryCache = new InfoMemoryCache<T>(cacheName);
            m_produceFunc = produceFunc;
        }

        public T GetCachedOrProduce(string key)
        {
            if (key == null)
                return null;

            var cached = m_memoryCache.GetCachedValue(key);
            if (cached != null)
                return cached;

            // In-flight calls are not shared here, so two threads that miss the same key both call
            // the producer, and the later Set overwrites the earlier value.
            var response = m_produceFunc.Invoke(key);

            // A null result is not cached, so every later call for that key calls the producer
            // again.
            if (response != null)
                m_memoryCache.SetCacheValue(key, response);

            return response;
        }

        public void Invalidate(string repositoryId) => m_memoryCache.RemoveFromMemoryCache(repositoryId);
    }

    public class CachedProducer<T, TIn> where T : class
    {
        private readonly InfoMemoryCache<T> m_memoryCache;
        private Func<TIn, T> m_produceFunc;
        private Func<TIn, string> m_keyFunc;

        public CachedProducer(string cacheName, Func<TIn, T> produceFunc, Func<TIn, string> keyFunc)
        {
            m_memoryCache = new InfoMemoryCache<T>(cacheName);
            m_produceFunc = produceFunc;
            m_keyFunc = keyFunc;
        }

        public T GetCachedOrProduce(TIn key)
        {
            var memoKey = m_keyFunc.Invoke(key);

            var cached = m_memoryCache.GetCachedValue(memoKey);
            if (cached != null)
                return cached;

            var response = m_produceFunc.Invoke(key);

            if (response != null)
                m_memoryCache.SetCacheValue(memoKey, response);

            return response;
        }

        /// <summary>
        /// Takes the string cache key, not TIn. For example, with keyFunc x =&gt; x.ToString(),
        /// input 42 is cached under "42", so Invalidate("42") removes that entry.
        /// </summary>
        public void Invalidate(string repositoryId) => m_memoryCache.RemoveFromMemoryCache(repositoryId);
    }
}
