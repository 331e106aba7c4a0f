/*
 * Declares a distributed cache keyed by a reference-type service parameter. It adds byte setters
 * without entry options, object storage and retrieval, and a string get-or-create.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Caching.Distributed;

namespace SupplyChain.Extensions.Caching.Interfaces
{
    public interface IServiceDistributedCache<TService> : IDistributedCache where TService : class
    {
        void Set(string key, byte[] value);
        Task SetAsync(string key, byte[] value, CancellationToken token);
        Task SetObjectAsync(string key, object value, CancellationToken cancellationToken);

        Task<T> GetObjectAsync<T>(string key, CancellationToken token);
        /// <summary>
        /// The factory receives a cancellation token and produces the string asynchronously.
        /// </summary>
        Task<string> GetOrCreateStringAsync(string key, Func<CancellationToken, Task<string>> factory, CancellationToken cancellationToken);
    }
}
