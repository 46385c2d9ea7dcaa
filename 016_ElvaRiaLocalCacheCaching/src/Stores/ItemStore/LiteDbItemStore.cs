/*
 * Keeps cache items, repositories, lookups from string object ids to item Guids, and
 * per-repository, per-lifestyle counters in one LiteDB file. Item changes that touch counters go
 * through UpdateCounts. An Incomplete item's Size is counted in PendingBytes and a Completed
 * item's in CompletedBytes, and every status or size change moves bytes between these totals.
 * Deleting an item also removes its lookups, and deleting a repository also removes its counter
 * rows. Methods that take both locks take the item lock before the counts lock, never the reverse.
 */
namespace ElvaRia.LocalCache.Caching.Stores.ItemStore
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;


    internal class LiteDbItemStore : IItemStore, IDisposable
    {
        private readonly LiteDB.LiteDatabase _database;
        /// <summary>
        /// Keyed by item id, so read-modify-write sequences on one item run one at a time.
        /// </summary>
        private readonly Threading.AsyncDuplicateLock<Guid> _itemLock = new Threading.AsyncDuplicateLock<Guid>();
        /// <summary>
        /// Keyed by repository id and held only inside UpdateCounts and DeleteCounts, so each
        /// counter row's find-then-upsert is not interleaved with another for the same repository.
        /// </summary>
        private readonly Threading.AsyncDuplicateLock<Guid> _countsLock = new Threading.AsyncDuplicateLock<Guid>();

        public LiteDbItemStore(string path)
        {
            _database = new LiteDB.LiteDatabase(Path.Combine(path, "files.db"));
        }

        public Models.Data.CacheStoreItem GetItem(Guid id)
        {
            return GetItemCollection().FindById(id);
        }

        public void CreateItem(Models.Data.CacheStoreItem item)
        {
            // No item lock is taken here. A new item adds one object and its full Size to pending
            // bytes, whatever its Status.
            GetItemCollection().Insert(item.Id, item);
            UpdateCounts(item.StoreId, item.Lifestyle, 1, 0, item.Size);
        }

        public bool DeleteItem(Guid id)
        {
            using (_itemLock.Lock(id))
            {
                var items = GetItemCollection();
                var item = items.FindById(id);
                // When the item is missing or its delete fails, the lookups and counters stay as
                // they were.
                if (item == null || items.Delete(id) == false)
                    return false;

                DeleteObjectIds(id);

                // Reverses where the counters hold this item's bytes. Incomplete sizes come out of
                // pending, Completed sizes out of completed, and any other status throws.
                switch (item.Status)
                {
                    case Models.CacheStatus.Incomplete:
                        UpdateCounts(item.StoreId, item.Lifestyle, -1, 0, -item.Size);
                        break;
                    case Models.CacheStatus.Completed:
                        UpdateCounts(item.StoreId, item.Lifestyle, -1, -item.Size, 0);
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
                return true;
            }
        }

        public bool SetLength(Guid id, long length)
        {
            using (_itemLock.Lock(id))
            {
                var itemCollection = GetItemCollection();

                var item = itemCollection.FindById(id);
                if (item == null)
                    return false;

                // Nothing is written when both Size and the recorded ContentLength already equal
                // length. If ContentLength is still null, execution continues so that it gets
                // filled in.
                if (length == item.Size && item.Metadata.ContentLength != null &&
                    item.Metadata.ContentLength == length)
                    return true;
                // Example: Size 100 and length 150 give diff 50, which goes to pending for an
                // Incomplete item or to completed for a Completed one. A shrink to 80 gives -20.
                var diff = length - item.Size;
                if (diff != 0)
                {
                    switch (item.Status)
                    {
                        case Models.CacheStatus.Incomplete:
                            UpdateCounts(item.StoreId, item.Lifestyle, 0, 0, diff);
                            break;
                        case Models.CacheStatus.Completed:
                            UpdateCounts(item.StoreId, item.Lifestyle, 0, diff, 0);
                            break;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                }

                item.Size = length;
                // ContentLength is set only the first time. Later calls change Size but leave the
                // earlier ContentLength.
                if (item.Metadata.ContentLength == null)
                    item.Metadata.ContentLength = length;
                if (itemCollection.Update(item) == false)
                    return false;
                return true;
            }
        }

        public bool SetLifestyle(Guid id, Models.CacheItemLifestyle lifestyle)
        {
            using (_itemLock.Lock(id))
            {
                var itemCollection = GetItemCollection();

                var item = itemCollection.FindById(id);
                if (item == null)
                    return false;

                if (item.Lifestyle == lifestyle) return true;

                // The item's object and bytes move from the old lifestyle row to the new one.
                var completedBytes = item.Status == Models.CacheStatus.Completed ? item.Size : 0;
                // Example: an Incomplete item of Size 40 gives completedBytes 0 and pendingBytes
                // 40. The old row gets -1, 0, -40 and the new row gets +1, 0, +40.
                var pendingBytes = item.Size - completedBytes;
                UpdateCounts(item.StoreId, item.Lifestyle, -1, -completedBytes, -pendingBytes);
                UpdateCounts(item.StoreId, lifestyle, 1, completedBytes, pendingBytes);

                item.Lifestyle = lifestyle;
                if (itemCollection.Update(item) == false)
                    return false;
                return true;
            }
        }

        public bool MarkComplete(Guid itemId)
        {
            using (_itemLock.Lock(itemId))
            {
                var itemCollection = GetItemCollection();
                var item = itemCollection.FindById(itemId);
                if (item == null)
                    return false;

                // A repeated call returns before touching the counters, so the bytes are never
                // moved twice.
                if (item.Status == Models.CacheStatus.Completed) return true;

                // The object count is unchanged. Only Size moves from pending to completed, for
                // example 40 pending becomes 40 completed.
                UpdateCounts(item.StoreId, item.Lifestyle, 0, item.Size, -item.Size);
                item.Status = Models.CacheStatus.Completed;
                if (itemCollection.Update(item) == false)
                    return false;
                return true;
            }
        }

        public ICollection<Models.Data.CacheStoreItem> GetAllItemsInRepository(Guid repoId)
        {
            var collection = GetItemCollection();
            return collection.Find(i => i.StoreId.Equals(repoId)).ToList();
        }


        public bool TryGetItemId(string objectId, out Guid itemId)
        {
            var lookups = GetLookupCollection();
            // The lookup document's key is the object id string itself.
            var lookup = lookups.FindById(objectId);
            if (lookup == null)
            {
                itemId = Guid.Empty;
                return false;
            }

            itemId = lookup.ItemId;
            return true;
        }

        public void AddObjectId(Guid itemId, string objectId)
        {
            using (_itemLock.Lock(itemId))
            {
                var lookups = GetLookupCollection();
                // The index on ItemId serves DeleteObjectIds, which removes lookups by item id
                // rather than by key.
                lookups.EnsureIndex(i => i.ItemId);
                lookups.Insert(new ObjectLookup(objectId, itemId));
            }
        }

        public Models.Data.CacheStoreRepository GetRepository(Guid id)
        {
            return GetRepositoryCollection().FindById(id);
        }

        public IEnumerable<Models.Data.CacheStoreRepository> GetRepositories()
        {
            return GetRepositoryCollection().FindAll().ToList();
        }

        public void CreateRepository(Models.Data.CacheStoreRepository repo)
        {
            GetRepositoryCollection().Insert(repo);
        }

        public bool DeleteRepository(Guid id)
        {
            // Only the repository record and its counter rows are removed. Its items and lookups
            // are not touched here.
            bool ret = GetRepositoryCollection().Delete(id);
            if (ret == false)
                return false;
            DeleteCounts(id);
            return true;
        }

        public bool UpdateRepository(Models.Data.CacheStoreRepository repository)
        {
            return GetRepositoryCollection().Update(repository);
        }


        public Dictionary<Models.CacheItemLifestyle, Models.ObjectCounts> GetCounts(Guid repositoryId)
        {
            var col = GetCountsCollection();
            // The result has one entry per lifestyle that has a counter row, and lifestyles with
            // no row are absent. UpdateCounts keeps a single row per repository and lifestyle, and
            // ToDictionary needs those keys to be unique.
            return col.Find(x=>x.RepositoryId.Equals(repositoryId)).ToDictionary(k => k.CacheItemLifestyle, v => v);
        }

        /// <summary>
        /// Each call looks up a collection by its fixed name instead of holding it in a field, so
        /// all four helpers stay in sync with the database.
        /// </summary>
        private LiteDB.ILiteCollection<Models.Data.CacheStoreItem> GetItemCollection()
        {
            return _database.GetCollection<Models.Data.CacheStoreItem>("items");
        }

        private LiteDB.ILiteCollection<Models.Data.CacheStoreRepository> GetRepositoryCollection()
        {
            return _database.GetCollection<Models.Data.CacheStoreRepository>("repositories");
        }

        private LiteDB.ILiteCollection<ObjectLookup> GetLookupCollection()
        {
            return _database.GetCollection<ObjectLookup>("lookups");
        }

        private LiteDB.ILiteCollection<Models.ObjectCounts> GetCountsCollection()
        {
            return _database.GetCollection<Models.ObjectCounts>("counts");
        }


        private void DeleteObjectIds(Guid itemId)
        {
            GetLookupCollection().DeleteMany(o => o.ItemId.Equals(itemId));
        }

        /// <summary>
        /// Runs under the counts lock so that it is not interleaved with an UpdateCounts for the
        /// same repository.
        /// </summary>
        private void DeleteCounts(Guid repositoryId)
        {
            using (_countsLock.Lock(repositoryId))
            {
                GetCountsCollection().DeleteMany(x => x.RepositoryId.Equals(repositoryId));
            }
        }

        private void UpdateCounts(Guid repositoryId, Models.CacheItemLifestyle cacheItemLifestyle, int count, long completed, long pending)
        {
            using (_countsLock.Lock(repositoryId))
            {
                var col = GetCountsCollection();
                // Finds the existing row for this repository and the captured lifestyle, or else
                // makes a new zeroed row that is saved by the Upsert below.
                Models.ObjectCounts GetOrDefault(Guid repoId)
                {
                    var o = col.FindOne(x => x.RepositoryId.Equals(repoId) && x.CacheItemLifestyle == cacheItemLifestyle);
                    return o ?? new Models.ObjectCounts(repoId, cacheItemLifestyle);
                }
                var objCount = GetOrDefault(repositoryId);
                // The deltas may be negative. Applying (-1, 0, -40) to a row holding 3 objects and
                // 100 pending bytes leaves 2 objects and 60 pending bytes.
                objCount.Objects += count;
                objCount.CompletedBytes += completed;
                objCount.PendingBytes += pending;
                col.EnsureIndex(x => x.RepositoryId);
                col.EnsureIndex(x => x.CacheItemLifestyle);
                // Inserts the row if it is new and replaces it otherwise.
                col.Upsert(objCount);
            }
        }

        public void Dispose()
        {
            // Closes the database file that every collection helper reads from.
            _database.Dispose();
        }


        /// <summary>
        /// Document type for the lookups collection, where Id is the external object id used as the
        /// key and ItemId names the cache item.
        /// </summary>
        private class ObjectLookup
        {
            /// <summary>
            /// Parameterless constructor that LiteDB's mapper uses to build instances when it reads
            /// documents.
            /// </summary>
            public ObjectLookup()
            {
            }

            public ObjectLookup(string id, Guid itemId)
            {
                Id = id;
                ItemId = itemId;
            }

            // ReSharper disable once UnusedAutoPropertyAccessor.Local
            // Need a get/set to encode/decode into LiteDB - ignored by us.
            public string Id { get; set; }
            public Guid ItemId { get; set; }
        }
    }
}
