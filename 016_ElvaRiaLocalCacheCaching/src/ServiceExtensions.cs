using System;
using System.Linq;
using ElvaRia.LocalCache.Caching.Eviction;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Providers;
using ElvaRia.LocalCache.Caching.Stores;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs;
using ElvaRia.LocalCache.Caching.Stores.ItemStore;
using ElvaRia.LocalCache.Caching.Utils;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Initializer;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Caching
{
    public static class ServiceExtensions
    {
        /// <summary>
        /// Registers the file cache: the cache service, the store (loaded by the initializer), the
        /// item index in the Data folder, the "opfs" file system, the "lfuda" evictor and the http
        /// provider behind the bandwidth throttler.
        /// </summary>
        public static void AddCaching(this IServiceCollection services, Initializer initializer, Action<FileCacheOptions> configure)
        {
            var options = new FileCacheOptions();
            configure?.Invoke(options);
            services.AddSingleton(options);

            services.AddSingleton<IItemStore>(p => new LiteDbItemStore(p.GetRequiredService<IApplicationPaths>().Data));
            services.AddSingleton<IFileSystemFactory>(p =>
            {
                var factory = new FileSystemFactory(p.GetRequiredService<ILoggerFactory>());
                factory.RegisterFileSystem(Opfs.Name, Opfs.Mount, Opfs.Create, Opfs.Destroy);
                return factory;
            });
            services.AddSingleton<IEvictorFactory<Guid>>(p =>
            {
                var factory = new EvictorFactory<Guid>(p);
                factory.RegisterEvictor("lfuda", CreateLfudaEvictor);
                return factory;
            });
            services.AddInitializableSingleton<ICacheStore, CacheStore>(initializer);
            services.AddSingleton<IThrottler>(p => new Throttler(options.ProviderBandwidthLimit, p.GetRequiredService<ILogger<Throttler>>()));
            services.AddSingleton<ICacheProvider, HttpCacheProvider>();
            services.AddSingleton<ICacheService, CacheService>();
        }

        /// <summary>
        /// The context is the repository id: the evictor starts with the repository's cached items,
        /// so they stay evictable after a restart.
        /// </summary>
        private static IEvictor<Guid> CreateLfudaEvictor(IServiceProvider services, string context)
        {
            var evictor = new LfudaEvictor<Guid>();
            if (Guid.TryParse(context, out var repositoryId))
            {
                var items = services.GetRequiredService<IItemStore>().GetAllItemsInRepository(repositoryId);
                foreach (var item in items.Where(i => i.Lifestyle == CacheItemLifestyle.Cached))
                {
                    evictor.Mark(item.Id);
                }
            }

            return evictor;
        }
    }
}
