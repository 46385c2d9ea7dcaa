using System;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.Eventer.DependencyInjection;
using ElvaRia.Eventer.Handler;
using ElvaRia.LocalCache.Common.Caching.File;
using ElvaRia.LocalCache.Common.Caching.Memory;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Events.File;
using ElvaRia.LocalCache.Common.Utils.CommandLineParser;
using ElvaRia.LocalCache.Common.Utils.DirectoryHelper;
using McMaster.Extensions.CommandLineUtils;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCommon
{
    public class CachingAndUtilsTests
    {
        public class Item
        {
            public string Name { get; set; }
        }

        [Fact]
        public void FileCacheKeepsItemsAcrossInstancesUntilTheyExpire()
        {
            using (var temp = new TempFolder())
            {
                using (var cache = new FileCache(temp.Path, TimeSpan.Zero))
                {
                    Assert.True(cache.Add("keep", new Item { Name = "a" }));
                    cache.Add("short", 5, TimeSpan.FromMilliseconds(200));
                    Assert.True(cache.TryGetValue("short", out int five) && five == 5);
                }

                Thread.Sleep(400);
                using (var cache = new FileCache(temp.Path, TimeSpan.Zero))
                {
                    Assert.Equal("a", cache.GetOrAdd("keep", () => new Item { Name = "b" }).Name);
                    Assert.False(cache.Exists("short"));
                    Assert.True(cache.Remove("keep"));
                    Assert.False(cache.Exists("keep"));
                }
            }
        }

        [Fact]
        public void MemoryCacheExpiresItems()
        {
            using (var cache = new MemoryCache(TimeSpan.Zero))
            {
                Assert.Equal(1, cache.GetOrAdd("k", () => 1, TimeSpan.FromMilliseconds(100)));
                Assert.Equal(1, cache.GetOrAdd("k", () => 2, TimeSpan.FromMilliseconds(100)));
                Thread.Sleep(300);
                Assert.False(cache.Exists("k"));
            }
        }

        public class Arguments
        {
            [CommandLineOption("service")]
            public bool RunAsService { get; set; }

            [CommandLineOption("env")]
            public string Environment { get; set; } = "production";

            public int Port { get; set; }
        }

        [Fact]
        public void CommandLineParserReadsFlagsAndValuesAndRefusesUnknownOptions()
        {
            var parsed = CommandLineParser.Parse<Arguments>(new[] { "--service", "--port", "5080" });
            Assert.True(parsed.RunAsService);
            Assert.Equal("production", parsed.Environment);
            Assert.Equal(5080, parsed.Port);
            Assert.Equal("development", CommandLineParser.Parse<Arguments>(new[] { "--env", "development" }).Environment);
            Assert.ThrowsAny<CommandParsingException>(() => CommandLineParser.Parse<Arguments>(new[] { "--setadmin" }));
        }

        [Fact]
        public void IsFullPathAcceptsUnixRootsAndRefusesRelativePaths()
        {
            Assert.True(DirectoryHelper.IsFullPath("/data"));
            Assert.True(DirectoryHelper.IsFullPath("/"));
            Assert.False(DirectoryHelper.IsFullPath("data/cache"));
            Assert.Throws<ArgumentNullException>(() => DirectoryHelper.IsFullPath(" "));
        }

        public class DeletedFiles : IEventHandler<FileDeleteEvent>
        {
            public static readonly TaskCompletionSource<Guid> Deleted = new TaskCompletionSource<Guid>();
            public Task HandleEventAsync(FileDeleteEvent evt)
            {
                Deleted.TrySetResult(evt.CacheItemId);
                return Task.CompletedTask;
            }
        }

        [Fact]
        public async Task EventServiceHandsEventsToTheScannedHandlers()
        {
            var services = new ServiceCollection().AddEventer();
            services.AddSingleton<ILogger<EventService>>(NullLogger<EventService>.Instance);
            services.AddSingleton<IEventService, EventService>();
            var provider = services.BuildServiceProvider();
            provider.ScanForHandlers(typeof(DeletedFiles).Assembly);
            var id = Guid.NewGuid();

            provider.GetRequiredService<IEventService>().FireAndForget(new FileDeleteEvent(id));

            Assert.Same(DeletedFiles.Deleted.Task, await Task.WhenAny(DeletedFiles.Deleted.Task, Task.Delay(5000)));
            Assert.Equal(id, await DeletedFiles.Deleted.Task);
        }
    }
}
