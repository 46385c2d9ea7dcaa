/*
 * Declares a disposable source of LiteDB collections, looked up by name either as untyped BSON
 * documents or as typed collections, which can also drop collections and begin transactions.
 */
using System;

using LiteDB;

namespace ElvaRia.LocalCache.Common.Data {
    public interface ILiteDbRepositoryFactory : IDisposable {

        ILiteCollection<BsonDocument> GetCollection ( string name );

        ILiteCollection<T> GetCollection<T> ( string name );

        bool DropCollection ( string name );

        bool BeginTransaction ();
    }
}
