/*
 * Typed wrapper over its own named MemoryCache. Each entry expires 24 hours after it was last set,
 * and a missing key reads as null when T is a reference type.
 */
using System;
using System.Runtime.Caching;

namespace BTSTypes.Utilities
{
    public class InfoMemoryCache<T>
    {
        private readonly MemoryCache m_memoryCache;

        public InfoMemoryCache(string name) => m_memoryCache = new MemoryCache(name, null);

        public void SetCacheValue(string key, T value) => m_memoryCache.Set(key, value, DateTimeOffset.UtcNow.AddHours(24), null);

        public T GetCachedValue(string key) => (T)m_memoryCache.Get(key, null);

        public void RemoveFromMemoryCache(string key) => m_memoryCache.Remove(key, null);

        public bool Contains(string key) => m_memoryCache.Contains(key, null);
    }
}
