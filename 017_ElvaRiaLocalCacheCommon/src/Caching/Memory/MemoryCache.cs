using System;
using System.Collections.Concurrent;
using System.Linq;

namespace ElvaRia.LocalCache.Common.Caching.Memory
{
    public class MemoryCache : BaseExpirationCache<MemoryCache>, IMemoryCache
    {
        private readonly ConcurrentDictionary<string, CacheItem> _items = new ConcurrentDictionary<string, CacheItem>();

        public MemoryCache() : this(TimeSpan.FromMinutes(1))
        {
        }

        public MemoryCache(TimeSpan expireTimeScanFrequency) : base(expireTimeScanFrequency)
        {
        }

        public bool TryGetValue<T>(string key, out T value)
        {
            CheckDisposed();
            ScanForExpiredItems();
            var now = DateTime.UtcNow;
            if (_items.TryGetValue(key, out var item) && !item.IsExpired(now))
            {
                item.LastAccessed = now;
                value = (T)item.Data;
                return true;
            }
            value = default(T);
            return false;
        }

        public bool Add<T>(string key, T value) => AddItem(key, value, null);

        public bool Add<T>(string key, T value, TimeSpan expireTime) => AddItem(key, value, expireTime);

        public T GetOrAdd<T>(string key, Func<T> valueFunc)
        {
            if (TryGetValue(key, out T value))
                return value;
            value = valueFunc();
            Add(key, value);
            return value;
        }

        public T GetOrAdd<T>(string key, Func<T> valueFunc, TimeSpan expireTime)
        {
            if (TryGetValue(key, out T value))
                return value;
            value = valueFunc();
            Add(key, value, expireTime);
            return value;
        }

        public bool Remove(string key)
        {
            CheckDisposed();
            return _items.TryRemove(key, out _);
        }

        public void Clear()
        {
            CheckDisposed();
            _items.Clear();
        }

        public bool Exists(string key) => TryGetValue(key, out object _);

        protected override void ScanForExpiredItems(MemoryCache cache, DateTime now)
        {
            foreach (var key in _items.Where(i => i.Value.IsExpired(now)).Select(i => i.Key).ToList())
                _items.TryRemove(key, out _);
        }

        private bool AddItem(string key, object value, TimeSpan? expireTime)
        {
            CheckDisposed();
            var now = DateTime.UtcNow;
            _items[key] = new CacheItem { Key = key, Data = value, LastAccessed = now, ExpireTime = now + expireTime };
            ScanForExpiredItems();
            return true;
        }
    }
}
