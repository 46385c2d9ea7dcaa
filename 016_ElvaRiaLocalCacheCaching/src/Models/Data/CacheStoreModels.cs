using System;

namespace ElvaRia.LocalCache.Caching.Models.Data
{
    /// <summary>
    /// One cached object as files.db keeps it: where it lives (repository and file id) and its state.
    /// </summary>
    public class CacheStoreItem
    {
        public Guid Id { get; set; }
        public Guid StoreId { get; set; }
        public uint StoreItemId { get; set; }
        public CacheItemLifestyle Lifestyle { get; set; }
        public CacheStatus Status { get; set; }
        public CacheStoreItemMetadata Metadata { get; set; }
        public long Size { get; set; }
    }

    public class CacheStoreItemMetadata
    {
        public long? ContentLength { get; set; }
        public string ContentType { get; set; }
    }

    /// <summary>
    /// One repository as files.db keeps it.
    /// </summary>
    public class CacheStoreRepository
    {
        public Guid Id { get; set; }
        public string Path { get; set; }
        public string Type { get; set; }
        public ulong MinSize { get; set; }
        public ulong MaxSize { get; set; }
        public string EvictorType { get; set; }
    }
}
