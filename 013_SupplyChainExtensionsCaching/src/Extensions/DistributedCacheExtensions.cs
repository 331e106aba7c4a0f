/*
 * Read-through helpers on IDistributedCache for byte arrays and strings. On a miss, the factory
 * produces the value, which is returned at once while the cache write runs without being awaited.
 * A failed write is only logged through a continuation, so callers never see it.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.Logging;

namespace SupplyChain.Extensions.Caching.Extensions
{
    public static class DistributedCacheExtensions
    {
        public static async Task<byte[]> GetOrCreateAsync(this IDistributedCache cache, string key, DistributedCacheEntryOptions options, Func<CancellationToken, Task<byte[]>> factory, ILogger logger, CancellationToken cancellationToken)
        {
            var dbResult = await cache.GetAsync(key, cancellationToken).ConfigureAwait(false);

            // Only null counts as a miss; an empty array found in the cache is returned as is.
            if (dbResult == null)
            {
                dbResult = await factory(cancellationToken).ConfigureAwait(false);

                // The write is started without the caller's cancellation token and is not awaited.
                // OnlyOnFaulted means the logging continuation runs only when the write throws.
                cache.SetAsync(key, dbResult, options).ContinueWith( task => {
                    logger.LogWarning(task.Exception, "Error occured while saving value to cache");
                }, CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.Default);
            }

            return dbResult;
        }

        public static async Task<string> GetOrCreateStringAsync(this IDistributedCache cache, string key, DistributedCacheEntryOptions options, Func<CancellationToken, Task<string>> factory, ILogger logger, CancellationToken cancellationToken)
        {
            var dbResult = await cache.GetStringAsync(key, cancellationToken).ConfigureAwait(false);

            if (dbResult == null)
            {
                dbResult = await factory(cancellationToken).ConfigureAwait(false);

                // Same unawaited write as the byte version; the string is returned before the
                // cache holds it.
                cache.SetStringAsync(key, dbResult, options).ContinueWith(task => {
                    logger.LogWarning(task.Exception, "Error occured while saving value to cache");
                }, CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.Default);
            }

            return dbResult;
        }
    }
}
