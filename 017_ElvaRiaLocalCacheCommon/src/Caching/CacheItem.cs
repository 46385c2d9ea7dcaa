using System;
using LiteDB;

namespace ElvaRia.LocalCache.Common.Caching
{
    public class CacheItem
    {
        [BsonId]
        public string Key { get; set; }
        public object Data { get; set; }
        public DateTime LastAccessed { get; set; }
        public DateTime? ExpireTime { get; set; }

        public bool IsExpired(DateTime now)
        {
            return ExpireTime != null && ExpireTime.Value < now;
        }
    }
}
