using System;
using System.Collections.Generic;
using Bentley.ECSystem;
using Bentley.Collections;


namespace DmsUtility
{
    /// <summary>
    /// Key class which combines two values - an integer and string and ability to use it as a dictionary key.
    /// We need that in order to be able to use dictionary when just int and string aren't enough to create unique key 

    /// </summary>
    public class IntIdInDsrcKey
    {

        public IntIdInDsrcKey(int objectId, string datasource)
        {
            this.objectId = objectId;
            this.datasource = datasource;
        }

        private int objectId;

        private string datasource;

        public override int GetHashCode()
        {
            return objectId.GetHashCode() ^ datasource.GetHashCode();
        }

        public override bool Equals(Object obj)
        {
            if (obj.GetType() != this.GetType()) return false;

            IntIdInDsrcKey key = obj as IntIdInDsrcKey;
            if (key.objectId != this.objectId) return false;
            return key.datasource.Equals(this.datasource);
        }

    }


    /// <summary>
    /// Dynamically cached thread-safe map.
    /// </summary>
    /// <typeparam name="TKEY"></typeparam>
    /// <typeparam name="TVALUE"></typeparam>
    public class CachedMap<TKEY, TVALUE>
    {

        /// <summary>
        /// entry class used to store values in dictionary
        /// </summary>
        private class CacheEntry
        {
            private double m_temperature;
            private uint m_lastTouch;
            private uint m_createTime;
            private TVALUE m_value;

            public CacheEntry(TVALUE valToCache, uint currHitCnt, ref CacheDynParams CDP)
            {
                init(valToCache, currHitCnt);
                m_temperature = (CDP.CACHE_BOILING_POINT - CDP.CACHE_FREEZING_POINT) * CDP.TEMP_INCREASE_ON_HIT_FACTOR;
            }

            public void init(TVALUE valToCache, uint currHitCnt)
            {
                m_value = valToCache;
                m_lastTouch = currHitCnt;
                m_createTime = unchecked((uint)Environment.TickCount); 
            }

            public void OnHit(uint currHitCnt, ref CacheDynParams CDP)
            {
                CoolDown(currHitCnt, ref CDP);
                m_temperature += (CDP.CACHE_BOILING_POINT - m_temperature)*CDP.TEMP_INCREASE_ON_HIT_FACTOR;
            }

            public double GetCurrTemp(uint currHitCnt, ref CacheDynParams CDP)
            {
                double coolingFactor = GetCoolingFactorForItem(currHitCnt - m_lastTouch, ref CDP);
                return m_temperature*coolingFactor;
            }

            public uint GetAge()
            {
                return unchecked((uint)Environment.TickCount - m_createTime);
            }

            public TVALUE GetValue()
            {
                return m_value;
            }

            private void CoolDown(uint currHitCnt, ref CacheDynParams CDP)
            {
                m_temperature = GetCurrTemp(currHitCnt, ref CDP);
                m_lastTouch = currHitCnt;
            }

            private static double GetCoolingFactorForItem(uint timeSpanSinceHit, ref CacheDynParams CDP)
            {
                return Math.Pow(CDP.COOLING_EFFECT_PER_HIT, timeSpanSinceHit);
            }

        }

        public CachedMap(ref CacheDynParams cdp)
        {
            CDP = cdp;
            m_hitCount = 0;
            m_cache = new Dictionary<TKEY, CacheEntry>();
        }


        private Dictionary<TKEY, CacheEntry> m_cache;

        private uint m_hitCount;

        private CacheDynParams CDP;

       
        /// <summary>
        /// Attempts to find item in dictionary. Returns true and set output argument value if the key is found and false otherwise.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool TryGetValue(TKEY key, out TVALUE value)
        {
            value = default(TVALUE);
            lock (this)
            {
                CacheEntry entry = null;
                if (m_cache.TryGetValue(key, out entry))
                {
                    if (entry.GetAge() > CDP.MAX_ENTRY_AGE)
                    {
                        m_cache.Remove(key);
                        return false;
                    }
                    value = entry.GetValue();
                    entry.OnHit(++m_hitCount, ref CDP);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// adds value to the dictionary. Should not be when dictionary contains the same key.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public void Add(TKEY key, TVALUE value)
        {
            lock (this)
            {
                CacheEntry entry = null;
                if (m_cache.TryGetValue(key, out entry)) // the key is already in - in such case OnHit is called which should deal with this situation
                {
                    entry.init(value, ++m_hitCount); // reinit item
                    entry.OnHit(++m_hitCount, ref CDP);
                    return;
                }

                List<TKEY> outdatedEntries = new List<TKEY>();

                if (m_cache.Count >= CDP.CAPACITY) // we have to free some space in cache
                {
                    // find the 'coolest' key
                    double coldestTemp = CDP.CACHE_FREEZING_POINT;
                    bool firstEntryFound = false;
                    TKEY coldestKey = default(TKEY);
                    foreach (KeyValuePair<TKEY, CacheEntry> kvp in m_cache)
                    {
                        // first delete all outdated entries
                        if (kvp.Value.GetAge() > CDP.MAX_ENTRY_AGE)
                        {
                            outdatedEntries.Add(kvp.Key);
                            continue;
                        }
                        double currTemp = kvp.Value.GetCurrTemp(m_hitCount, ref CDP);
                        if ((!firstEntryFound) || (currTemp < coldestTemp))
                        {
                            firstEntryFound = true;
                            coldestKey = kvp.Key;
                            coldestTemp = currTemp;
                        }
                    }

                    if (outdatedEntries.Count == 0)
                    {
                        m_cache.Remove(coldestKey);
                    }
                    else // that will keep values cached as long as possible ? (this might cause caching more data than we need...)
                    {
                        foreach (TKEY key1 in outdatedEntries) 
                        {
                            m_cache.Remove(key1);
                        }
                    }
                                 
                }
                entry = new CacheEntry(value, ++m_hitCount, ref CDP);
                m_cache.Add(key, entry);
            }
        }

    }


    /// <summary>
    /// Static cache dictionary to store ID's of parents which combine projectNo and datasource as the key
    /// </summary>
    public class CachedProjectToParentKeyMap
    {

        public static bool TryGetValue(int projectNo, string dsName, out ECTypedKey value)
        {
            Implementer map = getSingleton();
            return map.TryGetValue(new IntIdInDsrcKey(projectNo, dsName), out value);
        }

        public static void Add(int projectNo, string dsName, ECTypedKey value)
        {
            Implementer map = getSingleton();
            map.Add(new IntIdInDsrcKey(projectNo, dsName), value);
        }

        private static Implementer getSingleton()
        {
            if (null != m_sMap) return m_sMap;
            lock (typeof(Implementer))
            {
                return getSingletonLocked();
            }
        }

        private static Implementer getSingletonLocked()
        {
            if (null != m_sMap) return m_sMap;
            CacheDynParams cdp = new CacheDynParams();
            cdp.CACHE_FREEZING_POINT = 0.0;
            cdp.CACHE_BOILING_POINT = 100.0;
            cdp.TEMP_INCREASE_ON_HIT_FACTOR = 0.25;
            cdp.COOLING_EFFECT_PER_HIT = 0.999;
            cdp.MAX_ENTRY_AGE = 3 * 60 * 1000; // 3 min
            cdp.CAPACITY = 100 * 1000; // 100k items

            m_sMap = new Implementer(ref cdp);
            return m_sMap;
        }

        static CachedProjectToParentKeyMap()
        {
        }
        public CachedProjectToParentKeyMap() : base()
        {
        }

        private class Implementer : CachedMap<IntIdInDsrcKey, ECTypedKey>
        {
            public Implementer(ref CacheDynParams CDP)
                : base(ref CDP)
            {
                // NOP
            }
        }

        private static Implementer m_sMap;
    }

    /// <summary>
    /// Static cache dictionary to store user names and user names combined with integer and datasource name as the key
    /// </summary>
    public class CachedUserNameMap
    {
        public static bool TryGetValue(int userNo, string dsName, out String value)
        {
            Implementer map = getSingleton();
            return map.TryGetValue(new IntIdInDsrcKey(userNo, dsName), out value);
        }

        public static void Add(int userNo, string dsName, string value)
        {
            Implementer map = getSingleton();
            map.Add(new IntIdInDsrcKey(userNo, dsName), value);
        }

        private static Implementer getSingleton()
        {
            if (null != m_sMap) return m_sMap;
            lock (typeof(Implementer))
            {
                return getSingletonLocked();
            }
        }

        private static Implementer getSingletonLocked()
        {
            if (null != m_sMap) return m_sMap;
            CacheDynParams cdp = new CacheDynParams();
            cdp.CACHE_FREEZING_POINT = 0.0;
            cdp.CACHE_BOILING_POINT = 100.0;
            cdp.TEMP_INCREASE_ON_HIT_FACTOR = 0.25;
            cdp.COOLING_EFFECT_PER_HIT = 0.999;
            cdp.MAX_ENTRY_AGE = 15*60*1000; // 15 min
            cdp.CAPACITY = 100*1000; // 100k items
            
            m_sMap = new Implementer(ref cdp);
            return m_sMap;
        }

        static CachedUserNameMap()
        {
        }
        public CachedUserNameMap()
            : base()
        {
        }

        private class Implementer : CachedMap<IntIdInDsrcKey, String>
        {
            public Implementer(ref CacheDynParams CDP)
                : base(ref CDP)
            {
                // NOP
            }
        }

        private static Implementer m_sMap;
    }
}
