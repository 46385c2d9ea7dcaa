/*
 * Persistent key-value cache backed by a LiteDB file. Each value is stored as JSON plus its
 * assembly-qualified type name, so it can be rebuilt on read. Every public operation first checks
 * disposal, and all collection access goes through one lock. Reads, adds and removes also trigger
 * the base's expiry scan, whose override here deletes entries that are past their expiry.
 */
using System;
using LiteDB;
using ElvaRia.LocalCache.Common.Data;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.Common.Caching.File
{
    public class FileCache : BaseExpirationCache<FileCache>, IFileCache
    {
        /// <summary>
        /// Serialized form of one value; an empty instance, with both properties null, stands for a
        /// stored null.
        /// </summary>
        internal class CacheItemData
        {
            public string Json { get; set; }
            public string Type { get; set; }
        }
        private const string FileName = "cache.db";
        private const string CollectionName = "items";
        private readonly LiteDbRepositoryFactory _db;
        /// <summary>
        /// Passes a default expiry scan frequency of one minute to the base.
        /// </summary>
        public FileCache(string path) : this(path, TimeSpan.FromMinutes(1))
        {
        }
        private readonly object _collectionLock = new object();

        public FileCache(string path, TimeSpan expireTimeScanFrequency) : base(expireTimeScanFrequency)
        {
            _db = new LiteDbRepositoryFactory(path, FileName);
        }

        public bool TryGetValue<T>(string key, out T value)
        {
            CheckDisposed();
            CacheItem item = WithCollection(col => col.FindById(key));
            ScanForExpiredItems();
            if (item == null)
            {
                value = default(T);
                return false;
            }
            // An expired item that a scan has not yet deleted is reported as missing but is not
            // removed here.
            if (item.IsExpired(DateTime.UtcNow))
            {
                value = default(T);
                return false;
            }
            // A value stored as null comes back as null; if the stored type cannot be cast to T,
            // the cast throws.
            object res = Deserialize(((CacheItemData)item.Data));
            value = (T) res;
            return true;
        }

        public bool Add<T>(string key, T value)
        {
            CheckDisposed();
            bool added = AddItem(new CacheItem
            {
                Data = Serialize(value),
                Key = key,
                LastAccessed = DateTime.UtcNow,
                ExpireTime = null,
            });
            ScanForExpiredItems();
            return added;
        }

        public bool Add<T>(string key, T value, TimeSpan expireTime)
        {
            CheckDisposed();
            // One timestamp feeds both fields, so expiry falls exactly expireTime after the
            // recorded access; at UTC 10:00:00 with 30 seconds, ExpireTime is 10:00:30.
            DateTime accessTime = DateTime.UtcNow;
            bool added = AddItem(new CacheItem
            {
                Data = Serialize(value),
                Key = key,
                LastAccessed = accessTime,
                ExpireTime = accessTime + expireTime,
            });
            ScanForExpiredItems();
            return added;
        }

        public T GetOrAdd<T>(string key, Func<T> valueFunc)
        {
            CheckDisposed();
            // Lookup and add are separate locked steps, so concurrent callers can both run
            // valueFunc, and the later upsert replaces the earlier value.
            if(TryGetValue(key, out T value))
                return value;
            value = valueFunc();
            if (!Add(key, value))
                throw new Exception("Failed to add item");
            return value;
        }

        public T GetOrAdd<T>(string key, Func<T> valueFunc, TimeSpan expireTime)
        {
            CheckDisposed();
            if(TryGetValue(key, out T value))
                return value;
            value = valueFunc();
            if (!Add(key, value, expireTime))
                throw new Exception("Failed to add item");
            return value;
        }

        public bool Remove(string key)
        {
            CheckDisposed();
            bool removed = WithCollection(col => col.Delete(key));
            ScanForExpiredItems();
            return removed;
        }

        public void Clear()
        {
            CheckDisposed();
            // Drops the whole collection in one call; the next add recreates it, and EnsureIndex
            // restores its expiry index.
            _db.DropCollection(CollectionName);
        }

        public bool Exists(string key)
        {
            // Uses object as T, so a key whose stored value is null still counts as existing while
            // unexpired.
            return TryGetValue(key, out object _);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _db?.Dispose();
            }
            base.Dispose(disposing);
        }

        private bool AddItem(CacheItem item)
        {
            WithCollection(col =>
            {
                // The non-unique index on ExpireTime backs the range delete in the expiry scan;
                // ensuring it on every add is idempotent.
                col.EnsureIndex(i => i.ExpireTime, false);
                // Upsert replaces any existing entry with the same key, so Add overwrites instead
                // of failing on duplicates, and AddItem reports true either way.
                return col.Upsert(item.Key, item);
            });
            return true;
        }

        private T WithCollection<T>(Func<ILiteCollection<CacheItem>, T> withFunc)
        {
            lock (_collectionLock)
                return withFunc(_db.GetCollection<CacheItem>(CollectionName));
        }

        private static object Deserialize(CacheItemData itemData)
        {
            if (String.IsNullOrWhiteSpace(itemData.Type))
                return null;
            var type = Type.GetType(itemData.Type);
            return JsonConvert.DeserializeObject(itemData.Json, type, _serializerSettings);
        }

        private static CacheItemData Serialize(object data)
        {
            if (data == null)
                return new CacheItemData();
            return new CacheItemData
            {
                Json = JsonConvert.SerializeObject(data, _serializerSettings),
                Type = data.GetType().AssemblyQualifiedName
            };
        }
        
        protected override void ScanForExpiredItems(FileCache cache, DateTime now)
        {
            // Entries with a null expiry are never deleted here; an expiry strictly earlier than
            // now counts as expired.
            WithCollection(c => c.DeleteMany(i => i.ExpireTime != null && i.ExpireTime.Value < now));
        }
        
        /// <summary>
        /// Auto writes $type only where a member's runtime type differs from its declared type; the
        /// root type is stored separately in CacheItemData.Type.
        /// </summary>
        private static JsonSerializerSettings _serializerSettings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto
        };
    }
}
