/*
 * Declares a factory for named distributed cache accessors, each taking a name and a maximum entry
 * size in bytes.
 */
namespace SupplyChain.Extensions.Caching.Interfaces
{
    public interface ICacheAccessorFactory
    {
        IDistributedCacheAccessor<string, TValue> BuildCacheAccessor<TValue>(string name, int maxEntrySizeInBytes);
        IDistributedCacheAccessor<TKey, TValue> BuildCacheAccessor<TKey, TValue>(string name, int maxEntrySizeInBytes) where TKey : struct;
        /// <summary>
        /// Takes a function from key to string and places no constraint on the key type.
        /// </summary>
        IDistributedCacheAccessor<TKey, TValue> BuildCacheAccessor<TKey, TValue>(string name, int maxEntrySizeInBytes, System.Func<TKey, string> identificationStringBuilder);
    }
}
