/*
 * Key-based store of typed objects with get, add, set, update, delete and existence checks; Update
 * returns a bool, TryGetValue returns its value through out.
 */
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.DataStore {
    public interface IDataStore {

        T Get<T> ( string key );

        IEnumerable<T> GetAll<T> ();

        void Add<T> ( string key, T obj )
            where T : class;

        void Set<T> ( string key, T obj )
            where T : class;

        bool Update<T> ( string key, T obj )
            where T : class;

        void Delete ( string key );

        bool Exists ( string key );

        bool TryGetValue<T> ( string key, out T value );
    }
}
