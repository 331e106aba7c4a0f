/*
 * Tests the accessor that ICacheAccessorFactory builds over the in-memory IDistributedCache. It
 * checks that a stored value is read back, that a value over the size limit is not stored, and
 * that an entry that cannot be read is deleted. The tests also read the raw IDistributedCache to
 * check the key under which the accessor stored the value.
 */
using System;
using System.Threading;
using Microsoft.Extensions.Caching.Distributed;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using SupplyChain.Extensions.Caching.Accessibility;
using SupplyChain.Extensions.Caching.Interfaces;
using Xunit;

namespace SupplyChain.Extensions.Caching.Tests
{
    public class Entry
    {
        public string Name { get; set; }
        public int Count { get; set; }
    }

    public class CacheAccessorFactoryTests
    {
        readonly IServiceProvider _services = new ServiceCollection()
            .AddDistributedMemoryCache()
            .AddSingleton<ILoggerFactory>(NullLoggerFactory.Instance)
            .AddSingleton(typeof(ILogger<>), typeof(NullLogger<>))
            .AddCacheAccessorBuilder()
            .BuildServiceProvider();

        /// <summary>
        /// Builds an accessor for the "Entries" set. The assertions show that key "a1" is stored as
        /// "ENTRIES_A1", so the set name and key are upper-cased and joined with an underscore.
        /// </summary>
        IDistributedCacheAccessor<string, Entry> Accessor(int maxSize) =>
            _services.GetRequiredService<ICacheAccessorFactory>().BuildCacheAccessor<Entry>("Entries", maxSize);

        IDistributedCache Cache => _services.GetRequiredService<IDistributedCache>();

        [Fact]
        public void SetValueIsGotBack()
        {
            var accessor = Accessor(1000);
            accessor.SetAsync("a1", new Entry { Name = "first", Count = 3 }, CancellationToken.None).Wait();

            var (success, value) = accessor.TryGetAsync("a1", CancellationToken.None).Result;
            Assert.True(success);
            Assert.Equal("first", value.Name);
            Assert.Equal(3, value.Count);
            Assert.NotNull(Cache.GetString("ENTRIES_A1"));
            // A key that was never set reports no success.
            Assert.False(accessor.TryGetAsync("a2", CancellationToken.None).Result.success);
        }

        [Fact]
        public void ValueOverTheSizeLimitIsNotCached()
        {
            var accessor = Accessor(20);
            // The serialized entry is longer than the maxSize of 20, so SetAsync stores nothing
            // under the key.
            accessor.SetAsync("a1", new Entry { Name = "a name much longer than the limit" }, CancellationToken.None).Wait();

            Assert.False(accessor.TryGetAsync("a1", CancellationToken.None).Result.success);
            Assert.Null(Cache.GetString("ENTRIES_A1"));
        }

        [Fact]
        public void UnreadableEntryIsRemoved()
        {
            // A JSON string in place of an object cannot be read as an Entry, so reading it
            // reports no success and removes the key.
            Cache.SetString("ENTRIES_A1", "\"not an entry\"");

            Assert.False(Accessor(1000).TryGetAsync("a1", CancellationToken.None).Result.success);
            Assert.Null(Cache.GetString("ENTRIES_A1"));
        }
    }
}
