using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Searching;
using Bentley.ECSystem.Repository;

namespace DmsUtility
{
    public struct CacheDynParams
    {
        ///<summary>
        /// Under this effect. once content is cached, it needs a deep chill to keep it frozen.       
        ///</summary>
        public double CACHE_FREEZING_POINT;

        ///<summary>
        /// Temperature above which cached content is considered hot.
        ///</summary>
        public double CACHE_BOILING_POINT;

        //! This value is added to the temperature of cached entry kept in cold storage after every hit to it.
        public double TEMP_INCREASE_ON_HIT_FACTOR;

        //! Constant by which cached content cool when noone using it.
        public double COOLING_EFFECT_PER_HIT;

        //! Number of access to cached content before it expires.
        public uint MAX_ENTRY_AGE;

        ///<summary>
        /// The capacity after which the cache can be purged.
        ///</summary>
        public uint CAPACITY;
    }
}
