using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Exceptions;
using ElvaRia.LocalCache.Caching.Extensions;
using ElvaRia.LocalCache.Caching.IO;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Providers;
using ElvaRia.LocalCache.Caching.Stores;
using ElvaRia.LocalCache.Caching.Threading;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Caching
{
    /// <summary>
    /// Serves remote files through the cache store. An object is keyed by its address without the
    /// query items of signed addresses, so a new signature of the same file finds the cached copy.
    /// A file that is not cached is fetched whole and written into a new object while it streams to
    /// the caller; a byte range of a file that is not (yet) cached comes straight from the provider.
    /// </summary>
    internal class CacheService : ICacheService
    {
        private static readonly IList<string> SignatureQueryKeys = new[] {"Expires", "Signature", "Key-Pair-Id", "Policy"};

        private readonly ICacheStore _cacheStore;
        private readonly IEnumerable<ICacheProvider> _providers;
        private readonly ILogger<CacheService> _logger;
        private readonly AsyncDuplicateLock<string> _objectLock = new AsyncDuplicateLock<string>();
        private readonly ConcurrentDictionary<string, bool> _downloading = new ConcurrentDictionary<string, bool>();

        public CacheService(ICacheStore cacheStore, IEnumerable<ICacheProvider> providers, ILogger<CacheService> logger)
        {
            _cacheStore = cacheStore;
            _providers = providers;
            _logger = logger;
        }

        public Task<CachedObject> RequestFile(Uri fileUri, CancellationToken cancellationToken)
        {
            return RequestFile(fileUri, 0, null, cancellationToken);
        }

        public async Task<CachedObject> RequestFile(Uri fileUri, long offset, long? length, CancellationToken cancellationToken)
        {
            if (offset < 0 || length < 0) throw new ArgumentOutOfRangeException(nameof(offset), "Negative range");
            var objectId = GetObjectId(fileUri);
            var provider = GetProvider(fileUri);

            using (await _objectLock.LockAsync(objectId, cancellationToken).ConfigureAwait(false))
            {
                if (!_downloading.ContainsKey(objectId))
                {
                    var cacheObject = await _cacheStore.TryGetObject(objectId, cancellationToken).ConfigureAwait(false);
                    if (cacheObject != null)
                    {
                        if (cacheObject.IsComplete)
                        {
                            _logger.LogDebug("Serving {ObjectId} from cache", objectId);
                            return new CachedObject(new CacheReadStream(_cacheStore, cacheObject, offset, length),
                                cacheObject.CacheStoreItem.Metadata.ContentType);
                        }

                        // What is left of a download that did not finish is fetched again.
                        await _cacheStore.DeleteObject(cacheObject).ConfigureAwait(false);
                        cacheObject.File.Dispose();
                    }

                    if (offset == 0 && length == null)
                    {
                        var providerStream = await provider.Get(fileUri.ToString(), cancellationToken).ConfigureAwait(false);
                        try
                        {
                            cacheObject = await _cacheStore.CreateObject(objectId, new CacheObjectCreateOptions
                            {
                                ContentLength = providerStream.ContentLength,
                                ContentType = providerStream.ContentType
                            }).ConfigureAwait(false);
                        }
                        catch (CachingException e)
                        {
                            _logger.LogWarning(e, "Cannot cache {ObjectId}. Serving it from the provider", objectId);
                            return new CachedObject(providerStream, providerStream.ContentType);
                        }

                        _downloading[objectId] = true;
                        return new CachedObject(
                            new CacheWriteStream(_cacheStore, cacheObject, providerStream, () => _downloading.TryRemove(objectId, out _), _logger),
                            providerStream.ContentType);
                    }
                }
            }

            var stream = await provider.Get(fileUri.ToString(), offset, length, cancellationToken).ConfigureAwait(false);
            return new CachedObject(stream, stream.ContentType);
        }

        /// <summary>
        /// False while the file is being downloaded into the cache (it is in use); true once no cached
        /// copy is left.
        /// </summary>
        public async Task<bool> DeleteFile(Uri fileUri, CancellationToken cancellationToken)
        {
            var objectId = GetObjectId(fileUri);
            using (await _objectLock.LockAsync(objectId, cancellationToken).ConfigureAwait(false))
            {
                if (_downloading.ContainsKey(objectId))
                {
                    _logger.LogInformation("Cannot delete {ObjectId}. It is being downloaded", objectId);
                    return false;
                }

                if (!_cacheStore.TryGetObjectId(objectId, out var itemId))
                {
                    return true;
                }

                return await _cacheStore.DeleteObject(itemId).ConfigureAwait(false);
            }
        }

        public bool TryGetCachedObjectId(Uri fileUri, out Guid itemId)
        {
            return _cacheStore.TryGetObjectId(GetObjectId(fileUri), out itemId);
        }

        public Task<CacheRepository> AddRepository(string path, long minSize, long maxSize, string type, int blockSize = 4096)
        {
            if (minSize < 0 || maxSize < 0) throw new ArgumentException("Sizes must not be negative");
            return _cacheStore.AddRepository(path, (ulong)minSize, (ulong)maxSize, type, blockSize);
        }

        public Task DeleteRepository(Guid id) => _cacheStore.DeleteRepository(id);

        public Task<IEnumerable<CacheRepository>> GetRepositories() => _cacheStore.GetRepositories();

        public Task<CacheRepository> GetRepository(Guid id) => _cacheStore.GetRepository(id);

        public Task GrowRepository(Guid id, long maxSize)
        {
            if (maxSize < 0) throw new ArgumentException("Size must not be negative", nameof(maxSize));
            return _cacheStore.GrowRepository(id, (ulong)maxSize);
        }

        public Task<bool> SetObjectPermanent(Guid cacheItemId, DateTimeOffset expiryTime)
        {
            return _cacheStore.SetLifestyle(cacheItemId, CacheItemLifestyle.Permanent, expiryTime);
        }

        public Task<bool> SetObjectCached(Guid cacheItemId)
        {
            return _cacheStore.SetLifestyle(cacheItemId, CacheItemLifestyle.Cached);
        }

        private ICacheProvider GetProvider(Uri fileUri)
        {
            return _providers.FirstOrDefault(p => p.CanProvide(fileUri.ToString()))
                   ?? throw new CachingException("No provider for " + fileUri);
        }

        private static string GetObjectId(Uri fileUri)
        {
            return fileUri.DropQueryItems(SignatureQueryKeys).ToString();
        }
    }
}
