/*
 * Batch helpers over a cache accessor that call the single-key SetAsync or TryGetAsync once per
 * item, one after another. The lookup variants split identifiers into found pairs and misses,
 * keeping input order. TryGetDistinctAsync first drops identifiers that map to the same cache key.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using MoreLinq;

using SupplyChain.Extensions.Caching.Interfaces;

namespace SupplyChain.Extensions.Caching.Extensions
{
    public static class IDistributedCacheAccessorExtensions
    {
        public static async Task SetAsync<TKey, TValue>(this IDistributedCacheAccessor<TKey, TValue> accessor, IEnumerable<(TKey, TValue)> identifierValuePairCollection, CancellationToken cancellationToken)
        {
            // Items are awaited in sequence; if one write throws, the remaining items are not
            // written.
            foreach (var (identifier, value) in identifierValuePairCollection)
            {
                await accessor.SetAsync(identifier, value, cancellationToken).ConfigureAwait(false);
            }
        }

        public static async Task SetAsync<TKey, TValue>(this IDistributedCacheAccessor<TKey, TValue> accessor, IEnumerable<TValue> valueCollection, System.Func<TValue, TKey> keyAccessor, CancellationToken cancellationToken)
        {
            foreach (var value in valueCollection)
            {
                // keyAccessor is called once per value to give the identifier that value is stored
                // under.
                await accessor.SetAsync(keyAccessor(value), value, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Duplicate identifiers are each looked up and can appear more than once in either result
        /// list.
        /// </summary>
        public static async Task<(ICollection<(TKey, TValue)> cachedValues, ICollection<TKey> missingValues)> TryGetAsync<TKey, TValue>(this IDistributedCacheAccessor<TKey, TValue> accessor, IEnumerable<TKey> identifiers, CancellationToken cancellationToken)
        {
            var cachedValues = new List<(TKey, TValue)>();
            var missingValues = new List<TKey>();

            foreach (var identifier in identifiers)
            {
                // For DistributedCacheAccessor, a miss also covers a blank entry and an entry that
                // failed to parse and was removed.
                var (success, value) = await accessor.TryGetAsync(identifier, cancellationToken).ConfigureAwait(false);

                if (success)
                {
                    cachedValues.Add((identifier, value));
                }
                else
                {
                    missingValues.Add(identifier);
                }
            }

            return (cachedValues, missingValues);
        }

        public static async Task<(ICollection<(TKey, TValue)> cachedValues, ICollection<TKey> missingValues)> TryGetDistinctAsync<TKey, TValue>(this IDistributedCacheAccessor<TKey, TValue> accessor, IEnumerable<TKey> identifiers, CancellationToken cancellationToken)
        {
            // Comparing built cache keys rather than raw identifiers merges identifiers that yield
            // the same key, and DistinctBy keeps the first occurrence. With
            // DistributedCacheAccessor named "X", "ab" and "AB" both give "X_AB", so only "ab" is
            // looked up.
            IEnumerable<TKey> distinctIdentifiers = identifiers.DistinctBy(i => accessor.BuildCacheKey(i));

            return await TryGetAsync(accessor, distinctIdentifiers, cancellationToken).ConfigureAwait(false);
        }
    }
}
