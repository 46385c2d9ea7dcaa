using System;
using System.IO;
using ElvaRia.LocalCache.Caching.Models.Data;
using ElvaRia.LocalCache.Caching.Stores;
using LiteDB;

namespace ElvaRia.LocalCache.Caching.Models
{
    /// <summary>
    /// An open cache object: its file in the repository and its record.
    /// </summary>
    public class CacheObject
    {
        public IFileSystemFile File { get; }
        public CacheStoreItem CacheStoreItem { get; }
        public Guid Id => CacheStoreItem.Id;
        public bool IsComplete => CacheStoreItem.Status == CacheStatus.Completed;

        public CacheObject(IFileSystemFile file, CacheStoreItem cacheStoreItem)
        {
            File = file;
            CacheStoreItem = cacheStoreItem;
        }
    }

    public class CacheObjectCreateOptions
    {
        public CacheItemLifestyle Lifestyle { get; set; } = CacheItemLifestyle.Cached;
        public long? ContentLength { get; set; }
        public string ContentType { get; set; }
    }

    /// <summary>
    /// What the cache hands its caller: the content stream and its type.
    /// </summary>
    public class CachedObject
    {
        public Stream Stream { get; }
        public string ContentType { get; }

        public CachedObject(Stream stream, string contentType)
        {
            Stream = stream;
            ContentType = contentType;
        }
    }

    /// <summary>
    /// A repository as the API shows it, with its file system's figures while it is online.
    /// </summary>
    public class CacheRepository
    {
        public Guid Id { get; }
        public string Path { get; }
        public string Type { get; }
        public ulong MinSize { get; }
        public ulong MaxSize { get; }
        public bool Online { get; set; }
        public long BytesUsed { get; set; }
        public long BytesFree { get; set; }

        public CacheRepository(CacheStoreRepository repository)
        {
            Id = repository.Id;
            Path = repository.Path;
            Type = repository.Type;
            MinSize = repository.MinSize;
            MaxSize = repository.MaxSize;
        }
    }

    /// <summary>
    /// What a file system type needs to create a new container.
    /// </summary>
    public class CreateOptions
    {
        public string Path { get; set; }
        public ulong MaxSize { get; set; }
        public int BlockSize { get; set; }
    }

    /// <summary>
    /// Per repository and lifestyle: how many objects, and their bytes still downloading or complete.
    /// </summary>
    public class ObjectCounts
    {
        public ObjectCounts()
        {
        }

        public ObjectCounts(Guid repositoryId, CacheItemLifestyle cacheItemLifestyle)
        {
            Id = Guid.NewGuid();
            RepositoryId = repositoryId;
            CacheItemLifestyle = cacheItemLifestyle;
        }

        public Guid Id { get; set; }
        public Guid RepositoryId { get; set; }
        public CacheItemLifestyle CacheItemLifestyle { get; set; }
        public int Objects { get; set; }
        public long PendingBytes { get; set; }
        public long CompletedBytes { get; set; }

        [BsonIgnore]
        public long TotalBytes => PendingBytes + CompletedBytes;
    }
}
