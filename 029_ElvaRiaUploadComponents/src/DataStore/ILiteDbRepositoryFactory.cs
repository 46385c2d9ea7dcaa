using System;

using LiteDB;

namespace ElvaRia.Upload.Components.DataStore {
    /// <summary>
    /// Opens LiteDB collections by name and starts transactions; disposing closes the database.
    /// </summary>
    public interface ILiteDbRepositoryFactory : IDisposable {

        LiteCollection<BsonDocument> GetCollection ( string name );

        LiteCollection<T> GetCollection<T> ( string name );

        bool DropCollection ( string name );

        LiteTransaction BeginTransaction ();
    }
}
