using System;
using System.Diagnostics;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Extensions;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Models.Data;
using ElvaRia.LocalCache.Caching.Stores.ItemStore;
using ElvaRia.LocalCache.Caching.Threading;
using ElvaRia.LocalCache.Caching.Utils;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCaching
{
    public class RulesTests
    {
        [Fact]
        public async Task ThrottlerHoldsBytesToTheRate()
        {
            var throttler = new Throttler(100000, NullLogger<Throttler>.Instance);
            var watch = Stopwatch.StartNew();
            await throttler.ThrottleAsync(50000, default);
            Assert.InRange(watch.ElapsedMilliseconds, 400, 3000);

            throttler.SetLimit(0);
            Assert.False(throttler.Enabled);
            Assert.True(throttler.ThrottleAsync(int.MaxValue, default).IsCompleted);
        }

        [Fact]
        public void DropQueryItemsStripsOnlyTheGivenKeys()
        {
            var uri = new Uri("http://cdn.example/v.mp4?Signature=abc&q=1&Expires=2");
            Assert.Equal("http://cdn.example/v.mp4?q=1", uri.DropQueryItems(new[] { "Signature", "expires" }).ToString());
            Assert.Equal("http://cdn.example/v.mp4", new Uri("http://cdn.example/v.mp4?Signature=abc").DropQueryItems(new[] { "Signature" }).ToString());
            var plain = new Uri("http://cdn.example/v.mp4");
            Assert.Same(plain, plain.DropQueryItems(new[] { "Signature" }));
        }

        [Fact]
        public async Task AsyncDuplicateLockSerialisesOneKeyOnly()
        {
            var locks = new AsyncDuplicateLock<string>();
            var first = locks.Lock("a");
            var second = locks.LockAsync("a");
            Assert.True((await locks.LockAsync("b").WithTimeout()) != null);
            Assert.False(second.IsCompleted);
            first.Dispose();
            (await second.WithTimeout()).Dispose();
        }

        [Fact]
        public void CountsFollowCreateCompleteAndDelete()
        {
            using (var temp = new TempFolder())
            using (var store = new LiteDbItemStore(temp.Path))
            {
                var repository = Guid.NewGuid();
                var item = new CacheStoreItem { Id = Guid.NewGuid(), StoreId = repository, StoreItemId = 3, Lifestyle = CacheItemLifestyle.Cached, Status = CacheStatus.Incomplete, Metadata = new CacheStoreItemMetadata(), Size = 100 };
                store.CreateItem(item);
                store.AddObjectId(item.Id, "http://x/a");
                Assert.Equal((1, 100L, 0L), Counts(store, repository));

                Assert.True(store.SetLength(item.Id, 250));
                Assert.True(store.MarkComplete(item.Id));
                Assert.Equal((1, 0L, 250L), Counts(store, repository));

                Assert.True(store.DeleteItem(item.Id));
                Assert.Equal((0, 0L, 0L), Counts(store, repository));
                Assert.False(store.TryGetItemId("http://x/a", out _));
                Assert.False(store.DeleteItem(item.Id));
            }
        }

        private static (int, long, long) Counts(LiteDbItemStore store, Guid repository)
        {
            var counts = store.GetCounts(repository)[CacheItemLifestyle.Cached];
            return (counts.Objects, counts.PendingBytes, counts.CompletedBytes);
        }
    }

    internal static class TaskTimeout
    {
        public static async Task<T> WithTimeout<T>(this Task<T> task)
        {
            if (await Task.WhenAny(task, Task.Delay(5000)) != task) throw new TimeoutException();
            return await task;
        }
    }
}
