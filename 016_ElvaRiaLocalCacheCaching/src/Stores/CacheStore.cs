/*
 * Manages cached objects spread over several storage repositories, where each repository pairs a
 * mounted file system with an eviction tracker. Initialization loads the persisted repositories
 * into an in-memory map, and almost every later call goes through that map to find a repository's
 * file system and evictor. Creating an object picks a repository by how much of it is taken by
 * Permanent bytes, creates a file there and records the item in the item store. Writes and file
 * creation that run out of room evict one item at a time and then retry. Store-wide statistics are
 * computed lazily and cached until a create, delete or repository change clears them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Eviction;
using ElvaRia.LocalCache.Caching.Exceptions;
using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores.ItemStore;
using ElvaRia.LocalCache.Caching.Utils;
using ElvaRia.LocalCache.Common;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Events.File;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Statistics;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Abstractions.Metrics;
using Microsoft.Extensions.Logging;
using EventId = Microsoft.Extensions.Logging.EventId;
using FileNotFoundException = ElvaRia.LocalCache.Caching.Exceptions.FileNotFoundException;

namespace ElvaRia.LocalCache.Caching.Stores
{
    internal class CacheStore : ICacheStore, IInitializable, IDisposable
    {
        private readonly IItemStore _itemStore;
        private readonly IEvictorFactory<Guid> _evictorFactory;
        private readonly IFileSystemFactory _fileSystemFactory;
        private readonly ILogger _logger;
        private readonly IEventService _eventService;
        /// <summary>
        /// Keyed by repository id. An entry whose file system is null stands for a repository that
        /// failed to mount; it is kept so it can still be listed and deleted, but it is treated as
        /// offline everywhere else.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, FileSystemKeyValue> _fileSystems = new ConcurrentDictionary<Guid, FileSystemKeyValue>();
        private readonly SemaphoreSlim _initSemaphoreSlim = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Lazily filled by GetStats and reset to null by ClearStats; both touch it only while
        /// holding _cacheStatsLock.
        /// </summary>
        private StoreStats _cachedStats;
        private readonly object _cacheStatsLock = new object();

        private readonly IMeter _bytesRead;
        private readonly IMeter _bytesWritten;
        private readonly ICounter _evictions;

        public CacheStore(IItemStore itemStore, IEvictorFactory<Guid> evictorFactory, IFileSystemFactory fileSystemFactory, IStatisticsLogger statisticsLogger, ILogger<CacheStore> logger, IEventService eventService)
        {
            _itemStore = itemStore;
            _evictorFactory = evictorFactory;
            _fileSystemFactory = fileSystemFactory;
            _logger = logger;
            _eventService = eventService;

            // The gauges are callbacks that are evaluated when statistics are read. The first
            // three share one cached StoreStats, so reading them together walks the file systems
            // at most once until the cache is cleared.
            var client = statisticsLogger.CreateContext("Store");
            client.CreateGauge("Objects").Set(() => GetStats().ObjectCount);
            client.CreateGauge("Storage Free", Unit.Bytes).Set(() => GetStats().FreeBytes);
            client.CreateGauge("Storage Used", Unit.Bytes).Set(() => GetStats().UsedBytes);
            client.CreateGauge("Repositories").Set(() => _fileSystems.Values.Count);
            client.CreateGauge("Repositories.Online").Set(() => _fileSystems.Values.Count(f => f.Online));
            _evictions = client.CreateCounter("Evictions");
            _bytesRead = client.CreateMeter("Bytes Read", Unit.Bytes);
            _bytesWritten = client.CreateMeter("Bytes Written", Unit.Bytes);
        }

        /// <summary>
        /// Uses a double check around the semaphore so concurrent callers load repositories only
        /// once. IsInitialized is set only after LoadRepositories completes, so if loading throws,
        /// the flag stays false and a later call tries again.
        /// </summary>
        public async Task InitializeAsync()
        {
            if (IsInitialized) return;
            await _initSemaphoreSlim.WaitAsync().ConfigureAwait(false);
            try
            {
                if (IsInitialized) return;

                await LoadRepositories().ConfigureAwait(false);

                IsInitialized = true;
            }
            finally
            {
                _initSemaphoreSlim.Release();
            }
        }

        public bool IsInitialized { get; private set; }

        /// <summary>
        /// The meter is marked with the byte count the file actually returned, which can be less
        /// than count near the end of the data.
        /// </summary>
        public async Task<int> ReadAsync(CacheObject cacheObject, long position, byte[] buffer, int offset, int count)
        {
            var res = await cacheObject.File.ReadAsync(position, buffer, offset, count).ConfigureAwait(false);
            _bytesRead.Mark(res);
            return res;
        }

        /// <summary>
        /// Each time the store runs out of room, exactly one other item is evicted and the write is
        /// tried again. The loop ends with success, with an IOException that is not a disk-full
        /// error, or with FileSystemFullException once nothing more can be evicted.
        /// </summary>
        public async Task<bool> WriteAsync(CacheObject cacheObject, long position, byte[] bytes, int offset, int count)
        {
            while (true)
            {
                try
                {
                    await cacheObject.File.WriteAsync(position, bytes, offset, count).ConfigureAwait(false);
                    _bytesWritten.Mark(count);
                    return true;
                }
                catch (FileSystemFullException)
                {
                    _logger.LogInformation("File system {@RepoId} is full. Need to evict items to write {@ByteCount} bytes",
                        cacheObject.CacheStoreItem.StoreId,
                        count);
                    // Retry
                }
                catch (IOException e)
                {
                    _logger.LogWarning(e, "IO error while trying to write bytes ({HRResult}", e.HResult.ToString("X"));
                    if (!Helpers.IsDiskFull(e))
                    {
                        throw;
                    }

                    _logger.LogWarning(e, "Disk is full. Need to evict items");
                    // Retry
                }

                // Passes the object's own id so TryFreeSpace never evicts the object being
                // written.
                if (!await TryFreeSpace(cacheObject.CacheStoreItem.StoreId, cacheObject.Id).ConfigureAwait(false))
                {
                    throw new FileSystemFullException("No files to evict");
                }
            }
        }

        /// <summary>
        /// Null options fall back to defaults. The repository is chosen before any file exists.
        /// File creation retries after each single eviction, and if nothing can be evicted, the
        /// original FileSystemFullException is rethrown.
        /// </summary>
        public async Task<CacheObject> CreateObject(string objectId, CacheObjectCreateOptions options)
        {
            if (options == null) options = new CacheObjectCreateOptions();
            if (!Enum.IsDefined(typeof(CacheItemLifestyle), options.Lifestyle))
            {
                throw new ArgumentException("Unknown CacheItemLifestyle", nameof(options));
            }

            var (repoId, fs, evictor) = GetFreeStore(options.ContentLength);

            uint storeItemId;
            while (true)
            {
                try
                {
                    storeItemId = await fs.FileCreate();
                    break;
                }
                catch (FileSystemFullException e)
                {
                    _logger.LogInformation(e, "File system is full. Trying to free some space and trying again...");
                    if (!await TryFreeSpace(repoId))
                    {
                        throw;
                    }

                    _logger.LogInformation("Freed up some space, so trying to create the file again...");
                }
            }

            // A new item starts as Incomplete. Its Size is ContentLength, or 0 when no length is
            // known; for example, a null ContentLength gives Size 0.
            var cacheItem = new Models.Data.CacheStoreItem
            {
                Id = Guid.NewGuid(),
                StoreId = repoId,
                StoreItemId = storeItemId,
                Lifestyle = options.Lifestyle,
                Status = CacheStatus.Incomplete,
                Metadata = new Models.Data.CacheStoreItemMetadata
                {
                    ContentLength = options.ContentLength,
                    ContentType = options.ContentType
                },
                Size = options.ContentLength.GetValueOrDefault()
            };


            _logger.LogInformation("Creating new cache object {@Object}", cacheItem);
            _itemStore.CreateItem(cacheItem);
            _itemStore.AddObjectId(cacheItem.Id, objectId);

            // Only Cached items are registered with the evictor here; Permanent items are never
            // marked at creation.
            if (cacheItem.Lifestyle == CacheItemLifestyle.Cached)
            {
                evictor.Mark(cacheItem.Id);
            }

            _eventService.FireAndForget(new FileCreatedEvent(cacheItem.Id));
            var file = await fs.FileOpen(storeItemId, CancellationToken.None).ConfigureAwait(false);
            // Clearing the stats makes the gauges recompute object counts and bytes on their next
            // read.
            ClearStats();
            return ToObject(cacheItem, file);
        }

        /// <summary>
        /// Returns null for an unknown object id. GetFileSystem throws if the item's repository is
        /// missing or offline.
        /// </summary>
        public async Task<CacheObject> TryGetObject(string objectId, CancellationToken cancellationToken)
        {
            if (!_itemStore.TryGetItemId(objectId, out var itemId))
            {
                return null;
            }
            var item = _itemStore.GetItem(itemId);

            var (fs, evictor) = GetFileSystem(item.StoreId);

            try
            {
                var file = await fs.FileOpen(item.StoreItemId, cancellationToken).ConfigureAwait(false);
                // Opening a Cached item marks it with the evictor again, which records the access.
                if (item.Lifestyle == CacheItemLifestyle.Cached)
                {
                    evictor.Mark(itemId);
                }

                return ToObject(item, file);
            }
            catch (FileNotFoundException)
            {
                await DeleteItemInternal(item.Id, true, false).ConfigureAwait(false);
                return null;
            }
        }

        /// <summary>
        /// The two overloads differ only in the force flag handed on to the file system's delete:
        /// false when deleting through an open CacheObject, true when deleting by id.
        /// </summary>
        public Task<bool> DeleteObject(CacheObject cacheObject)
        {
            return DeleteItemInternal(cacheObject.Id, false);
        }

        public Task<bool> DeleteObject(Guid cacheItemId)
        {
            return DeleteItemInternal(cacheItemId, true);
        }

        /// <summary>
        /// Returns false for an unknown item, and true without touching the evictor when the
        /// lifestyle is already the requested one. The evictor is changed before the item store,
        /// and the item store's result is returned as the outcome.
        /// </summary>
        public Task<bool> SetLifestyle(Guid cacheObjectId, CacheItemLifestyle lifestyle, DateTimeOffset? expiryTime = null)
        {
            var item = _itemStore.GetItem(cacheObjectId);
            if (item == null) return Task.FromResult(false);

            if (lifestyle == item.Lifestyle) return Task.FromResult(true);

            var (_, evictor) = GetFileSystem(item.StoreId);

            switch (lifestyle)
            {
                case CacheItemLifestyle.Cached:
                    evictor.Unlock(cacheObjectId);
                    break;
                case CacheItemLifestyle.Permanent:
                    if (expiryTime == null) throw new ArgumentException("Permanent files must have an expiryTime");
                    // The lock duration is the time left until expiry; for example, an expiryTime
                    // one hour from now gives a TimeSpan of about one hour.
                    if (!evictor.Lock(cacheObjectId, expiryTime.Value - DateTimeOffset.UtcNow))
                    {
                        _logger.LogWarning("Failed to set item {CacheObjectId} lifestyle. Item was not found in evictor", cacheObjectId);
                        return Task.FromResult(false);
                    }
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(lifestyle), lifestyle, null);
            }

            return Task.FromResult(_itemStore.SetLifestyle(cacheObjectId, lifestyle));
        }

        /// <summary>
        /// The file system is created at the path before the repository record is saved, so a
        /// failed Create leaves no record behind. The evictor is keyed by the repository id in "N"
        /// format, which is 32 hex digits without hyphens.
        /// </summary>
        public async Task<CacheRepository> AddRepository(string path, ulong minSize, ulong maxSize, string type, int blockSize)
        {
            CheckInitialized();

            if (!Directory.Exists(path))
            {
                throw new CachingIOException("Directory does not exist");
            }

            var repo = new Models.Data.CacheStoreRepository
            {
                Id = Guid.NewGuid(),
                Path = path,
                Type = type,
                MinSize = minSize,
                MaxSize = maxSize,
                EvictorType = "lfuda",
            };

            _logger.LogInformation("Creating new repository {@Repository}", repo);

            await _fileSystemFactory.Create(type, new CreateOptions
            {
                Path = path,
                MaxSize = maxSize,
                BlockSize = blockSize,
            }).ConfigureAwait(false);

            _itemStore.CreateRepository(repo);

            var evictor = _evictorFactory.Create(repo.EvictorType, repo.Id.ToString("N"));
            // The new file system is mounted and added to the map only after the record exists, so
            // GetFreeStore can pick it right away.
            var fileSystem = await _fileSystemFactory.Mount(type, path).ConfigureAwait(false);
            _fileSystems.TryAdd(repo.Id, new FileSystemKeyValue(repo, fileSystem, evictor));

            ClearStats();
            return new CacheRepository(repo);
        }

        /// <summary>
        /// The entry is removed from the map first, so during deletion GetFreeStore cannot choose
        /// this repository and GetFileSystem rejects it. Items are deleted without an evictor, with
        /// force set. Their files are removed only when the repository is online.
        /// </summary>
        public async Task DeleteRepository(Guid id)
        {
            CheckInitialized();

            _logger.LogInformation("Deleting repository {Id}...", id);

            if (!_fileSystems.TryRemove(id, out var fs))
            {
                throw new RepositoryNotFoundException(id);
            }
            ClearStats();

            var repo = _itemStore.GetRepository(id);
            if (repo == null)
            {
                throw new ElvaRia.LocalCache.Caching.Exceptions.RepositoryNotFoundException(id);
            }

            var repoOnline = fs.Online;
            if (!repoOnline)
            {
                _logger.LogWarning("File system for repository {Id} is not online", id);
            }

            var items = _itemStore.GetAllItemsInRepository(repo.Id);
            _logger.LogInformation("Deleting {Count} items from repository...", items.Count);
            foreach (var item in items)
            {
                _logger.LogDebug("Deleting item {Id}", item.Id);
                await DeleteItemInternal(item, fs.FileSystem, null, repoOnline, true).ConfigureAwait(false);
            }
            _logger.LogInformation("All files deleted");


            // An offline repository has no mounted file system to unmount or destroy, so only its
            // records are removed.
            if (repoOnline)
            {
                var path = fs.FileSystem.MountPath;
                var type = fs.FileSystem.TypeName;

                await _fileSystemFactory.Unmount(fs.FileSystem).ConfigureAwait(false);
                await _fileSystemFactory.Destroy(type, path).ConfigureAwait(false);
            }

            _itemStore.DeleteRepository(id);
            _logger.LogInformation("Repository {Id} deleted", id);
        }

        /// <summary>
        /// ToList takes a snapshot of the entries, but Select is lazy, so each repository's file
        /// system stats are read only when the caller enumerates the result.
        /// </summary>
        public Task<IEnumerable<CacheRepository>> GetRepositories()
        {
            return Task.FromResult(_fileSystems.Values.ToList().Select(ToCacheRepository));
        }

        public Task<CacheRepository> GetRepository(Guid id)
        {
            return Task.FromResult(_fileSystems.TryGetValue(id, out var res) ? ToCacheRepository(res) : null);
        }

        /// <summary>
        /// For an offline repository only the stored record data is returned; BytesFree, BytesUsed
        /// and Online are filled in only when a file system is mounted.
        /// </summary>
        private static CacheRepository ToCacheRepository(FileSystemKeyValue fileSystemKeyValue)
        {
            var res = new CacheRepository(fileSystemKeyValue.Repository);
            if (!fileSystemKeyValue.Online) return res;

            var stats = fileSystemKeyValue.FileSystem.GetStats();
            res.BytesFree = stats.BytesFree;
            res.BytesUsed = stats.BytesUsed;
            res.Online = true;
            return res;
        }


        /// <summary>
        /// maxSize is unsigned, so the check rejects only zero. The stored MaxSize is then taken
        /// from the file system's stats after growing, not from the argument.
        /// </summary>
        public async Task GrowRepository(Guid id, ulong maxSize)
        {
            if (maxSize <= 0)
            {
                throw new ArgumentException("Size must be greater than 0", nameof(maxSize));
            }

            CheckInitialized();
            var repo = _itemStore.GetRepository(id);
            if (repo == null)
            {
                throw new RepositoryNotFoundException(id);
            }

            var (fs, _) = GetFileSystem(id);
            await fs.Grow(maxSize).ConfigureAwait(false);

            repo.MaxSize = fs.GetStats().MaxSize;
            if (!_itemStore.UpdateRepository(repo))
            {
                _logger.LogError("Repo {id} not found in item store", id);
                throw new CachingException("Failed to update repository");
            }

            ClearStats();
        }

        /// <summary>
        /// When the object already reports itself complete, the length is left as it is; otherwise
        /// the item store must accept the new length or a CachingException is thrown.
        /// </summary>
        public Task SetLength(CacheObject cacheObject, long length)
        {
            if (cacheObject.IsComplete)
            {
                _logger.LogDebug("Skipping SetLength. Object is not complete");
                return Task.CompletedTask;
            }

            var item = cacheObject.CacheStoreItem;
            if (!_itemStore.SetLength(item.Id, length))
            {
                throw new CachingException("Failed to set the length of " + item.Id);
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// The item store is updated first, and the in-memory item is changed only after that
        /// succeeds, so the passed object matches what was persisted.
        /// </summary>
        public Task MarkComplete(CacheObject cacheObject)
        {
            if (!_itemStore.MarkComplete(cacheObject.Id))
            {
                throw new CachingException("Failed to complete " + cacheObject.Id);
            }

            cacheObject.CacheStoreItem.Status = CacheStatus.Completed;
            return Task.CompletedTask;
        }

        public bool TryGetObjectId(string objectId, out Guid itemId)
        {
            return _itemStore.TryGetItemId(objectId, out itemId);
        }

        #region Private Methods

        /// <summary>
        /// Only online repositories are considered. Any repository whose Permanent bytes take less
        /// than a quarter of its free room is returned at once. Otherwise the one with the lowest
        /// ratio wins. For example, with MaxSize 1000 and 100 Permanent bytes, free is 900 and the
        /// ratio is about 0.11, so it is returned. With 300 Permanent bytes, free is 700 and the
        /// ratio is about 0.43, so it only becomes a candidate.
        /// </summary>
        private (Guid repoId, IFileSystem fs, IEvictor<Guid> evictor) GetFreeStore(long? approxSize)
        {
            CheckInitialized();

            // This counts offline entries too, so when every repository is offline the method gets
            // past this check and throws "All file systems are full" instead.
            if (_fileSystems.Count == 0) throw new CachingException("No file systems");
            var candidates = new SortedList<double, KeyValuePair<Guid, FileSystemKeyValue>>();
            foreach (var fs in _fileSystems.Where(fs => fs.Value.Online))
            {
                var counts = _itemStore.GetCounts(fs.Key);
                var cachedBytes = 0L;
                var permBytes = 0L;
                if (counts.TryGetValue(CacheItemLifestyle.Permanent, out var permStat))
                {
                    permBytes = permStat.TotalBytes;
                }

                if (counts.TryGetValue(CacheItemLifestyle.Cached, out var cachedStat))
                {
                    cachedBytes = cachedStat.TotalBytes;
                }

                // Free room here counts only Permanent bytes against MaxSize, because Cached bytes
                // can be evicted. The ulong subtraction has no floor, so if
                // permanent bytes exceed MaxSize the result wraps to a very large number instead of
                // going negative.
                var freeBytes = fs.Value.Repository.MaxSize - (ulong)permBytes;
                // A known size that does not fit is skipped; for example, approxSize 800 against
                // 700 free bytes excludes that repository.
                if (approxSize != null && approxSize.Value > (long)freeBytes)
                {
                    continue;
                }
                var ratio = (double)permBytes / freeBytes;
                if (ratio < 0.25)
                {
                    return (fs.Key, fs.Value.FileSystem, fs.Value.Evictor);
                }

                // SortedList.Add throws on a duplicate key, so of two stores with exactly the same
                // ratio only the first is kept as a candidate.
                if (!candidates.ContainsKey(ratio))
                {
                    candidates.Add(ratio, fs);
                }
            }

            if (candidates.Count == 0)
            {
                throw new CachingException("All file systems are full");
            }

            // SortedList keeps its keys in ascending order, so the first entry has the lowest
            // ratio of Permanent bytes to free bytes.
            var fsKvp = candidates.First();
            return (fsKvp.Value.Key, fsKvp.Value.Value.FileSystem, fsKvp.Value.Value.Evictor);
        }

        private static CacheObject ToObject(Models.Data.CacheStoreItem item, IFileSystemFile file)
        {
            return new CacheObject(file, item);
        }

        /// <summary>
        /// Returns false only when no record exists. The item's repository must be online, or
        /// GetFileSystem throws before anything is deleted.
        /// </summary>
        private async Task<bool> DeleteItemInternal(Guid itemId, bool force, bool deleteFromFileSystem = true)
        {
            _logger.LogDebug("Deleting item {ItemId}", itemId);
            var item = _itemStore.GetItem(itemId);
            if (item == null)
            {
                _logger.LogWarning("Cannot delete item {ItemId}. Not found in database", itemId);
                return false;
            }

            var (fs, evictor) = GetFileSystem(item.StoreId);

            await DeleteItemInternal(item, fs, evictor, deleteFromFileSystem, force).ConfigureAwait(false);
            ClearStats();
            _logger.LogInformation("Item {ItemId} deleted", itemId);
            return true;
        }

        /// <summary>
        /// The order is file first, then the evictor entry, then the record. A file that is already
        /// gone is only logged, so the record is still removed. A null evictor, as passed by
        /// DeleteRepository, skips the evictor step.
        /// </summary>
        private async Task DeleteItemInternal(Models.Data.CacheStoreItem item, IFileSystem fileSystem, IEvictor<Guid> evictor = null, bool deleteFromFileSystem = true, bool force = false)
        {
            if (deleteFromFileSystem)
            {
                try
                {
                    await fileSystem.FileDelete(item.StoreItemId, force).ConfigureAwait(false);
                }
                catch (FileNotFoundException e)
                {
                    _logger.LogWarning(new EventId(LoggingEvents.FailedToDeleteFile), e, "Failed to delete file from file system");
                }
            }

            if (evictor != null)
            {
                if (evictor.Remove(item.Id))
                {
                    _logger.LogDebug("Item {ItemId} removed from evictor", item.Id);
                }
                else
                {
                    _logger.LogDebug("Item {ItemId} not removed from evictor. Probably not in evictor...", item.Id);
                }
            }

            // The delete event is fired only when the item store actually removed the record.
            if (!_itemStore.DeleteItem(item.Id))
            {
                _logger.LogWarning("Failed to delete item {ItemId} from the item store", item.Id);
                return;
            }

            _logger.LogDebug("{ItemId} deleted", item.Id);
            _eventService.FireAndForget(new FileDeleteEvent(item.Id));
        }

        /// <summary>
        /// Walks the evictor's candidates until one is deleted, so each successful call frees
        /// exactly one item. Every candidate handed out is disposed in the finally block, including
        /// skipped ones and any that failed to delete.
        /// </summary>
        private async Task<bool> TryFreeSpace(Guid storeId, Guid? cacheObjectId = null)
        {
            if (_logger.IsEnabled(LogLevel.Debug))
            {
                _logger.LogDebug("Trying to free space for store {StoreId}", storeId);
            }

            var (fs, evictor) = GetFileSystem(storeId);

            var evictItems = new List<IEvictorItem<Guid>>();
            try
            {
                while (evictor.TryGetNext(out var evictItem))
                {
                    if (_logger.IsEnabled(LogLevel.Debug))
                    {
                        _logger.LogDebug("Evicting item {ItemId}", evictItem.Item);
                    }
                    evictItems.Add(evictItem);

                    if (cacheObjectId != null)
                    {
                        if (evictItem.Item.Equals(cacheObjectId.Value))
                        {
                            _logger.LogInformation("Skipping evict item {ItemId} because it is the current item", cacheObjectId.Value);
                            continue;
                        }
                    }

                    // Deleting by id with force false also removes the item from the evictor and
                    // clears the cached stats.
                    if (await DeleteItemInternal(evictItem.Item, false))
                    {
                        _evictions.Increment();
                        return true;
                    }
                    _logger.LogError("Failed to delete evicted file {ItemId}", evictItem.Item);
                }
            }
            finally
            {
                foreach (var item in evictItems)
                {
                    item.Dispose();
                }
            }

            _logger.LogWarning("No items can be evicted from repo {@RepoId}", storeId);
            return false;
        }

        /// <summary>
        /// Throws RepositoryNotFoundException for an unknown id and CachingException for a
        /// repository whose file system is not mounted, so callers only ever get a usable file
        /// system.
        /// </summary>
        private (IFileSystem fileSystem, IEvictor<Guid> evictor) GetFileSystem(Guid storeId)
        {
            CheckInitialized();
            if (!_fileSystems.TryGetValue(storeId, out var fsKeyValue))
            {
                throw new RepositoryNotFoundException(storeId);
            }

            if (!fsKeyValue.Online)
            {
                throw new CachingException("File system is not mounted");
            }

            return (fsKeyValue.FileSystem, fsKeyValue.Evictor);
        }

        /// <summary>
        /// A repository that fails to mount or to create its evictor is logged and still added to
        /// the map. When the mount failed, its null file system marks it offline. TryAdd keeps the
        /// first entry when two records share an id.
        /// </summary>
        private async Task LoadRepositories()
        {
            _logger.LogDebug("Loading Repositories...");
            var repos = _itemStore.GetRepositories().ToList();
            _logger.LogDebug("Found {@RepositoryCount} repositories", repos.Count);
            foreach (var repo in repos)
            {
                IFileSystem fs = null;
                IEvictor<Guid> evictor = null;
                try
                {
                    fs = await _fileSystemFactory.Mount(repo.Type, repo.Path).ConfigureAwait(false);
                    evictor = _evictorFactory.Create(repo.EvictorType, repo.Id.ToString("N"));
                }
                catch (Exception e)
                {
                    _logger.LogError(new EventId(LoggingEvents.FailedToLoadRepository), e, "Failed to load repository {Id} at {Path}", repo.Id, repo.Path);
                }
                _fileSystems.TryAdd(repo.Id, new FileSystemKeyValue(repo, fs, evictor));

                fs = null;
                evictor = null;
            }
        }

        /// <summary>
        /// The sums cover online file systems only. They are reused until ClearStats runs, so
        /// between creates, deletes and repository changes the gauges report the last computed
        /// values even after writes.
        /// </summary>
        private StoreStats GetStats()
        {
            lock (_cacheStatsLock)
            {
                if (_cachedStats != null) return _cachedStats;

                _logger.LogDebug("Populating CacheStore stats");

                _cachedStats = new StoreStats();
                foreach (var fs in _fileSystems.Values.Where(fs => fs.Online))
                {
                    var fsStats = fs.FileSystem.GetStats();
                    _cachedStats.ObjectCount += fsStats.ObjectCount;
                    _cachedStats.FreeBytes += fsStats.BytesFree;
                    _cachedStats.UsedBytes += fsStats.BytesUsed;
                }

                return _cachedStats;
            }
        }

        private void ClearStats()
        {
            lock (_cacheStatsLock)
            {
                if (_cachedStats == null) return;
                _logger.LogDebug("Clearing CacheStore stats");
                _cachedStats = null;
            }
        }

        /// <summary>
        /// A plain Exception is thrown here, not a CachingException.
        /// </summary>
        private void CheckInitialized()
        {
            if (!IsInitialized) throw new Exception("CacheStore is not initialized");
        }

        /// <summary>
        /// Each unmount failure is logged and the loop moves on, so one failing file system does
        /// not stop the others from being unmounted.
        /// </summary>
        private async Task UnmountAllFileSystems()
        {
            foreach (var kvp in _fileSystems)
            {
                if (kvp.Value.Online)
                {
                    try
                    {
                        await _fileSystemFactory.Unmount(kvp.Value.FileSystem).ConfigureAwait(false);
                    }
                    catch (Exception e)
                    {
                        _logger.LogError("Error unmounting filesystem", e);
                    }
                }
            }
        }

        #endregion
        /// <summary>
        /// Online depends only on whether a file system was mounted; the evictor is not considered.
        /// </summary>
        private class FileSystemKeyValue
        {
            public IFileSystem FileSystem { get; }
            public IEvictor<Guid> Evictor { get; }
            public Models.Data.CacheStoreRepository Repository { get; }
            public bool Online => FileSystem != null;

            public FileSystemKeyValue(Models.Data.CacheStoreRepository repository, IFileSystem fileSystem, IEvictor<Guid> evictor)
            {
                Repository = repository;
                FileSystem = fileSystem;
                Evictor = evictor;
            }
        }

        private class StoreStats
        {
            public long ObjectCount { get; set; }
            public long FreeBytes { get; set; }
            public long UsedBytes { get; set; }
        }

        /// <summary>
        /// Blocks on the asynchronous unmount so every online file system has been handled before
        /// Dispose returns.
        /// </summary>
        public void Dispose()
        {
            _initSemaphoreSlim?.Dispose();
            UnmountAllFileSystems().GetAwaiter().GetResult();
        }
    }
}
