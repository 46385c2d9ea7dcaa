using System;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Caching.Exceptions;
using ElvaRia.LocalCache.Caching.Exceptions.Provider;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;
using ElvaRia.LocalCache.Common.Events.File;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCaching
{
    /// <summary>
    /// The jobs of the file cache through ICacheService, as 014's CacheController and 023's
    /// StoreApiController call it, on temp folders and a loopback file server.
    /// </summary>
    public class CacheServiceTests
    {
        [Fact]
        public async Task AFileServedTwiceIsFetchedUpstreamOnceAndRangesComeFromTheCache()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                await host.Cache.AddRepository(temp.Path, 0, 1 << 20, "opfs", 16384);
                var content = FileServer.Content(100000, 1);
                var uri = server.Add("/video.mp4", content);

                Assert.Equal(content, await host.Get(uri));
                Assert.Equal(content, await host.Get(uri));
                Assert.Equal(content.Skip(40000).Take(1000), await host.Get(uri, 40000, 1000));
                Assert.Equal(1, server.GetsOf("/video.mp4"));
                Assert.True(host.Cache.TryGetCachedObjectId(uri, out var id));
                Assert.Contains(host.Events, e => e is FileCreatedEvent c && c.CacheItemId == id);
            }
        }

        [Fact]
        public async Task ADeletedFileIsFetchedAgain()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                await host.Cache.AddRepository(temp.Path, 0, 1 << 20, "opfs", 16384);
                var uri = server.Add("/a.mp4", FileServer.Content(50000, 2));
                await host.Get(uri);
                Assert.True(host.Cache.TryGetCachedObjectId(uri, out var id));

                Assert.True(await host.Cache.DeleteFile(uri, CancellationToken.None));
                Assert.False(host.Cache.TryGetCachedObjectId(uri, out _));
                Assert.Contains(host.Events, e => e is FileDeleteEvent d && d.CacheItemId == id);
                Assert.Equal(0, (await host.Cache.GetRepositories()).Single().BytesUsed);

                await host.Get(uri);
                Assert.Equal(2, server.GetsOf("/a.mp4"));
            }
        }

        [Fact]
        public async Task AFileBeingDownloadedIsInUseAndAnUnfinishedDownloadIsNotKept()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                await host.Cache.AddRepository(temp.Path, 0, 1 << 20, "opfs", 16384);
                var uri = server.Add("/b.mp4", FileServer.Content(200000, 3));
                var result = await host.Cache.RequestFile(uri, CancellationToken.None);
                await result.Stream.ReadAsync(new byte[1000], 0, 1000);

                Assert.False(await host.Cache.DeleteFile(uri, CancellationToken.None));
                result.Stream.Dispose();
                Assert.False(host.Cache.TryGetCachedObjectId(uri, out _));
            }
        }

        [Fact]
        public async Task RepositoriesAreAddedGrownReloadedAfterARestartAndDeleted()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            {
                var store = temp.Combine("store");
                var uri = server.Add("/c.mp4", FileServer.Content(70000, 4));
                Guid id;
                using (var host = CacheHost.Start(temp.Path))
                {
                    await Assert.ThrowsAsync<CachingIOException>(() => host.Cache.AddRepository(store, 0, 1 << 20, "opfs", 16384));
                    System.IO.Directory.CreateDirectory(store);
                    id = (await host.Cache.AddRepository(store, 0, 1 << 20, "opfs", 16384)).Id;
                    await host.Get(uri);
                    await host.Cache.GrowRepository(id, 2 << 20);
                }

                using (var host = CacheHost.Start(temp.Path))
                {
                    var repository = await host.Cache.GetRepository(id);
                    Assert.True(repository.Online);
                    Assert.Equal(2ul << 20, repository.MaxSize);
                    Assert.Equal(5 * 16384, repository.BytesUsed);
                    Assert.Equal(FileServer.Content(70000, 4), await host.Get(uri));
                    Assert.Equal(1, server.GetsOf("/c.mp4"));

                    await host.Cache.DeleteRepository(id);
                    Assert.Empty(await host.Cache.GetRepositories());
                    Assert.False(host.Cache.TryGetCachedObjectId(uri, out _));
                    Assert.Empty(System.IO.Directory.GetFiles(store));
                }
            }
        }

        [Fact]
        public async Task EvictionFreesSpaceInAFullRepositoryButSparesAPinnedItem()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                // 16 blocks of 4096: three files of 5 blocks, then a file of 2 blocks that does not fit.
                var repository = await host.Cache.AddRepository(temp.Path, 0, 16 * 4096, "opfs", 4096);
                var uris = Enumerable.Range(0, 3).Select(i => server.Add("/f" + i, FileServer.Content(20000, 10 + i))).ToList();
                foreach (var uri in uris) await host.Get(uri);
                Assert.True(host.Cache.TryGetCachedObjectId(uris[0], out var pinned));
                Assert.True(await host.Cache.SetObjectPermanent(pinned, DateTimeOffset.UtcNow.AddHours(1)));

                var last = server.Add("/g", FileServer.Content(5000, 20));
                Assert.Equal(FileServer.Content(5000, 20), await host.Get(last));

                Assert.True(host.Cache.TryGetCachedObjectId(last, out _));
                Assert.True(host.Cache.TryGetCachedObjectId(uris[0], out _));
                Assert.False(host.Cache.TryGetCachedObjectId(uris[1], out _));
                Assert.True(host.Cache.TryGetCachedObjectId(uris[2], out _));
                Assert.Equal(12 * 4096, (await host.Cache.GetRepository(repository.Id)).BytesUsed);
            }
        }

        [Fact]
        public async Task AFileLargerThanTheRoomLeftByCachedFilesEvictsThem()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                // 16 blocks of 4096: a cached file of 10 blocks, then one of 10 that fits only after eviction.
                await host.Cache.AddRepository(temp.Path, 0, 16 * 4096, "opfs", 4096);
                var first = server.Add("/h0", FileServer.Content(40000, 30));
                await host.Get(first);

                var second = server.Add("/h1", FileServer.Content(40000, 31));
                Assert.Equal(FileServer.Content(40000, 31), await host.Get(second));
                Assert.True(host.Cache.TryGetCachedObjectId(second, out _));
                Assert.False(host.Cache.TryGetCachedObjectId(first, out _));
            }
        }

        [Fact]
        public async Task TheStoreRejectsBadRequests()
        {
            using (var temp = new TempFolder())
            using (var server = new FileServer())
            using (var host = CacheHost.Start(temp.Path))
            {
                var repository = await host.Cache.AddRepository(temp.Path, 0, 1 << 20, "opfs", 16384);
                await Assert.ThrowsAsync<ArgumentException>(() => host.Cache.GrowRepository(repository.Id, 0));
                await Assert.ThrowsAsync<RepositoryNotFoundException>(() => host.Cache.DeleteRepository(Guid.NewGuid()));

                var uri = server.Add("/p.mp4", FileServer.Content(1000, 5));
                await host.Get(uri);
                host.Cache.TryGetCachedObjectId(uri, out var id);
                var store = host.Services.GetRequiredService<ICacheStore>();
                await Assert.ThrowsAsync<ArgumentException>(() => store.SetLifestyle(id, CacheItemLifestyle.Permanent));

                var missing = await Assert.ThrowsAsync<ProviderStreamHttpException>(() => host.Cache.RequestFile(new Uri(server.BaseUrl + "/missing"), CancellationToken.None));
                Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode);
            }
        }
    }
}
