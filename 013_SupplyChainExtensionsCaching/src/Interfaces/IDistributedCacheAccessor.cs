using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Caching.Distributed;

namespace SupplyChain.Extensions.Caching.Interfaces
{
    public interface IDistributedCacheAccessor<TKey, TValue>
    {
        /// <summary>
        /// Sets a value with the given key.
        /// </summary>
        /// <param name="identifier">Key to store the value.</param>
        /// <param name="value">Value to store in the distributed cache.</param>
        /// <param name="cancellationToken">The <see cref="CancellationToken"/> to use.</param>
        /// <returns>The <see cref="Task"/> that represents the asynchronous operation.</returns>
        Task SetAsync(TKey identifier, TValue value, CancellationToken cancellationToken);
        Task SetAsync(TKey identifier, TValue value, DistributedCacheEntryOptions options, CancellationToken cancellationToken);
        Task<(bool success, TValue value)> TryGetAsync(TKey identifier, CancellationToken cancellationToken);
        string BuildCacheKey(TKey identifier);
    }
}
