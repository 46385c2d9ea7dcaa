/*
 * Implements IDataStore on LiteDB collections obtained from a repository factory, one collection
 * per DataStoreContext. The collection name is resolved once in the constructor. Each single
 * operation runs under an instance lock; TryGetValue combines two separately locked calls.
 * Disposing the store also disposes the factory it was given.
 */
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.Upload.Components.DataStore.Models;
using LiteDB;
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.DataStore
{
    public class LiteDbDataStore : IDataStore
    {
        /// <summary>
        /// Null when the context has no mapping in GetCollectionName.
        /// </summary>
        private readonly string _collectionName;
        private readonly ILiteDbRepositoryFactory _factory;
        /// <summary>
        /// Per instance: two stores built on the same factory do not share this lock.
        /// </summary>
        private readonly object _lock = new Object();

        public LiteDbDataStore(ILiteDbRepositoryFactory factory, DataStoreContext context)
        {
            _factory = factory;
            _collectionName = GetCollectionName(context);
        }

        public T Get<T>(string key)
        {
            lock (_lock)
            {
                return GetCollection<T>().FindById(key);
            }
        }

        /// <summary>
        /// The lock covers only obtaining the result; the caller enumerates it after the lock is
        /// released.
        /// </summary>
        public IEnumerable<T> GetAll<T>()
        {
            lock (_lock)
            {
                return GetCollection<T>().FindAll();
            }
        }

        public void Add<T>(string key, T obj) where T : class
        {
            try
            {
                lock (_lock)
                {
                    GetCollection<T>().Insert(key, obj);
                }
            }
            catch (LiteDB.LiteException e)
            {
                // A duplicate key is reported as such; all other store errors are rethrown
                // unchanged.
                if (e.ErrorCode == LiteDB.LiteException.INDEX_DUPLICATE_KEY)
                {
                    throw new DuplicateKeyException(key, e);
                }

                throw;
            }
        }

        /// <summary>
        /// Returns false when no document has this key; nothing is inserted.
        /// </summary>
        public bool Update<T>(string key, T obj) where T : class
        {
            lock (_lock)
            {
                return GetCollection<T>().Update(key, obj);
            }
        }

        /// <summary>
        /// Inserts when the key is absent and replaces the document when it is present.
        /// </summary>
        public void Set<T>(string key, T obj) where T : class
        {
            lock (_lock)
            {
                GetCollection<T>().Upsert(key, obj);
            }
        }

        /// <summary>
        /// Uses the untyped BsonDocument collection, because deleting by id needs no element type.
        /// </summary>
        public void Delete(string key)
        {
            lock (_lock)
            {
                GetCollection().Delete(key);
            }
        }

        public bool Exists(string key)
        {
            lock (_lock)
            {
                // Matches on LiteDB's document id field, which holds the key given to Insert,
                // Update or Upsert.
                return GetCollection().Exists(Query.EQ("_id", key));
            }
        }

        /// <summary>
        /// The value comes from a second, separately locked lookup after Exists returns true.
        /// </summary>
        public bool TryGetValue<T>(string key, out T value)
        {
            if (Exists(key))
            {
                value = Get<T>(key);
                return true;
            }

            value = default(T);
            return false;
        }

        private ILiteCollection<T> GetCollection<T>()
        {
            return _factory.GetCollection<T>(_collectionName);
        }

        private ILiteCollection<BsonDocument> GetCollection()
        {
            return _factory.GetCollection(_collectionName);
        }

        /// <summary>
        /// Each context maps to a fixed collection name; an unmapped context gives null.
        /// </summary>
        private string GetCollectionName(DataStoreContext context)
        {
            switch (context)
            {
                case DataStoreContext.Video:
                    return "videos";
                case DataStoreContext.Chapter:
                    return "chapters";
                case DataStoreContext.CoverImage:
                    return "coverimages";
                case DataStoreContext.Subtitle:
                    return "subtitles";
                case DataStoreContext.Resource:
                    return "resources";
                case DataStoreContext.Application:
                    return "application";
                default:
                    return null;
            }
        }

        /// <summary>
        /// The factory passed to the constructor is disposed here, so it must not be used after
        /// this store is disposed.
        /// </summary>
        public void Dispose()
        {
            _factory.Dispose();
        }
    }
}
