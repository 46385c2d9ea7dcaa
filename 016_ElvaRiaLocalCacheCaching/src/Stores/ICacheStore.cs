/*
 * Internal object store. Objects are created or looked up by string id, read and written at
 * positions, sized with SetLength and marked complete. They are deleted by object or by item id
 * and given a lifestyle. Repository calls here take ulong sizes where ICacheService takes long.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using ElvaRia.LocalCache.Caching.Models;

using Nito.AsyncEx;

namespace ElvaRia.LocalCache.Caching.Stores
{
    internal interface ICacheStore
    {
        Task<int> ReadAsync(Models.CacheObject cacheObject, long position, byte[] buffer, int offset, int count);
        /// <summary>
        /// Writes report success as a bool rather than a count, while reads return an int.
        /// </summary>
        Task<bool> WriteAsync(Models.CacheObject cacheObject, long position, byte[] bytes, int offset, int count);
        Task<CacheObject> CreateObject(string objectId, CacheObjectCreateOptions options);
        Task<CacheObject> TryGetObject(string objectId, CancellationToken cancellationToken);

        Task<bool> DeleteObject(CacheObject cacheObject);
        Task<bool> DeleteObject(Guid cacheItemId);

        Task<bool> SetLifestyle(Guid cacheObjectId, CacheItemLifestyle lifestyle, DateTimeOffset? expiryTime = default);

        /// <summary>
        /// Block size defaults to 4096, the same default as ICacheService.AddRepository.
        /// </summary>
        Task<CacheRepository> AddRepository(string path, ulong minSize, ulong maxSize, string type, int blockSize = 4096);

        Task DeleteRepository(Guid id);

        Task<IEnumerable<CacheRepository>> GetRepositories();

        Task<CacheRepository> GetRepository(Guid id);

        Task GrowRepository(Guid id, ulong maxSize);

        Task SetLength(CacheObject cacheObject, long length);

        /// <summary>
        /// Marks the object as complete once all of its bytes are written.
        /// </summary>
        Task MarkComplete(CacheObject cacheObject);

        /// <summary>
        /// Looks up an object's item id only, without opening it.
        /// </summary>
        bool TryGetObjectId(string objectId, out Guid itemId);
    }
}
