/*
 * Key-value cache contract: typed lookups, adds with optional expiry, get-or-add with a value
 * factory, removal, clearing and existence checks.
 */
using System;

namespace ElvaRia.LocalCache.Common.Caching
{
    public interface ICache
    {
        bool TryGetValue<T>(string key, out T value);
        bool Add<T>(string key, T value);
        bool Add<T>(string key, T value, TimeSpan expireTime);
        T GetOrAdd<T>(string key, Func<T> valueFunc);
        T GetOrAdd<T>(string key, Func<T> valueFunc, TimeSpan expireTime);
        bool Remove(string key);
        void Clear();
        bool Exists(string key);
    }
}
