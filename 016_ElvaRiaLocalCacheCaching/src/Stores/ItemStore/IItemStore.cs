/*
 * Synchronous index of cache items and repositories keyed by Guid: items are created, fetched,
 * deleted, resized, given a lifestyle and marked complete, with string object ids mapped to item
 * ids; repositories are created, listed, updated and deleted, and per-repository counts are
 * grouped by lifestyle.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Models.Data;
using Microsoft.Extensions.DependencyInjection;
using Nito.AsyncEx;

namespace ElvaRia.LocalCache.Caching.Stores.ItemStore
{
    internal interface IItemStore
    {
        CacheStoreItem GetItem(Guid id);
        void CreateItem(CacheStoreItem item);
        bool DeleteItem(Guid id);
        bool SetLength(Guid id, long length);
        bool SetLifestyle(Guid id, CacheItemLifestyle lifestyle);
        bool MarkComplete(Guid itemId);
        bool TryGetItemId(string objectId, out Guid itemId);

        /// <summary>
        /// Update an item object id mapping in the index.
        /// </summary>
        void AddObjectId(Guid itemId, string objectId);

        ICollection<CacheStoreItem> GetAllItemsInRepository(Guid repoId);

        CacheStoreRepository GetRepository(Guid id);
        IEnumerable<CacheStoreRepository> GetRepositories();
        void CreateRepository(CacheStoreRepository repo);
        bool DeleteRepository(Guid id);

        bool UpdateRepository(CacheStoreRepository repository);

        /// <summary>
        /// Counts come back as one ObjectCounts per CacheItemLifestyle key for the given
        /// repository.
        /// </summary>
        Dictionary<CacheItemLifestyle, ObjectCounts> GetCounts(Guid repositoryId);
    }
}
