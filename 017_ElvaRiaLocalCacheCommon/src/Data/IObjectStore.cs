/*
 * Declares a key-based object store with three groups of operations: plain values under a key,
 * hashes that map field names to values under a key, and sets of values under a key. The value
 * type is chosen per call through a generic parameter.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Common.Data
{
    public interface IObjectStore
    {
        T Get<T>(string key);
        bool TryGetValue<T>(string key, out T value);
        void Add<T>(string key, T value);
        void Set<T>(string key, T value);
        bool Update<T>(string key, T value);
        void Delete(string key);
        bool Exists(string key);

        void HashAdd<T>(string key, string field, T value);
        bool HashDelete(string key);
        bool HashDelete<T>(string key, string field);
        int HashCount(string key);
        bool HashTryGetValue<T>(string key, string field, out T value);
        /// <summary>
        /// Returns the whole hash as a dictionary keyed by field name.
        /// </summary>
        Dictionary<string, T> HashGetMembers<T>(string key);

        void SetAdd<T>(string key, T value);
        bool SetContains<T>(string key, T value);
        HashSet<T> SetGetMembers<T>(string key);
        bool SetDelete<T>(string key, T value);
        int SetCount<T>(string key);
    }
}
