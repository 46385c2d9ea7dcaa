/*
 * Defines a disposable store of typed objects keyed by string. It supports getting, listing,
 * adding, updating, setting, deleting, checking existence and trying to get.
 */
using ElvaRia.Upload.Components.DataStore.Models;
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.DataStore
{
    public interface IDataStore : IDisposable
    {
        T Get<T>(string key);

        IEnumerable<T> GetAll<T>();

        /// <summary>
        /// LiteDbDataStore reports an existing key by throwing DuplicateKeyException.
        /// </summary>
        void Add<T>(string key, T obj) where T : class;

        bool Update<T>(string key, T obj) where T : class;

        void Set<T>(string key, T obj) where T : class;

        void Delete(string key);

        bool Exists(string key);

        bool TryGetValue<T>(string key, out T value);
    }
}
