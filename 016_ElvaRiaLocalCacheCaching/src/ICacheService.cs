/*
 * Public surface of the local cache. Files are requested by URI, either whole or by offset and
 * optional length. Files can also be deleted or mapped to a cached item id. Repositories are
 * added, listed, fetched, grown and deleted.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

using ElvaRia.LocalCache.Caching.Eviction;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;

namespace ElvaRia.LocalCache.Caching
{
    public interface ICacheService
    {
        Task<CachedObject> RequestFile(Uri fileUri, long offset, long? length,
            CancellationToken cancellationToken);

        Task<CachedObject> RequestFile(Uri fileUri, CancellationToken cancellationToken);

        Task<bool> DeleteFile(Uri fileUri, CancellationToken cancellationToken);

        bool TryGetCachedObjectId(Uri fileUri, out Guid itemId);
        Task<CacheRepository> AddRepository(string path, long minSize, long maxSize, string type, int blockSize = 4096);

        Task DeleteRepository(Guid id);

        Task<IEnumerable<CacheRepository>> GetRepositories();

        Task<CacheRepository> GetRepository(Guid id);
        Task GrowRepository(Guid id, long maxSize);

        /// <summary>
        /// Lifestyle changes are keyed by cache item id rather than URI, and the permanent
        /// lifestyle also takes an expiry time.
        /// </summary>
        Task<bool> SetObjectPermanent(Guid cacheItemId, DateTimeOffset expiryTime);
        Task<bool> SetObjectCached(Guid cacheItemId);
    }
}
