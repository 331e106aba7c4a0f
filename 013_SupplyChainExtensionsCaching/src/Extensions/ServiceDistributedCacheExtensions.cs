/*
 * Read-through helper for a service-scoped cache that stores objects. When the stored result
 * equals default(T), it calls the factory, returns that result, and saves it in the background,
 * logging only failed saves.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Extensions.Logging;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching.Extensions
{
    public static class ServiceDistributedCacheExtensions
    {
        public static async Task<T> GetOrCreateObjectAsync<T, TService>(this IServiceDistributedCache<TService> cache, string key, Func<CancellationToken, Task<T>> factory, ILogger logger, CancellationToken cancellationToken) where TService : class
        {
            var dbResult = await cache.GetObjectAsync<T>(key, cancellationToken).ConfigureAwait(false);

            // A stored value equal to default, such as 0 for int or false for bool, counts as a
            // miss, so the factory runs again on every call.
            if (EqualityComparer<T>.Default.Equals(dbResult, default(T)))
            {
                dbResult = await factory(cancellationToken).ConfigureAwait(false);

                // Saved with a default token that can never be cancelled, so cancelling the caller
                // does not stop the write.
                cache.SetObjectAsync(key, dbResult, default(CancellationToken)).ContinueWith(task =>
                {
                    logger.LogWarning(task.Exception, "Error occured while saving value to cache");
                }, CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.Default);
            }

            return dbResult;
        }
    }
}
