using System;
using LiteDB;

namespace ElvaRia.LocalCache.Common.Data
{
    public interface ILiteDbRepositoryFactory : IDisposable
    {
        LiteCollection<BsonDocument> GetCollection(string name);
        LiteCollection<T> GetCollection<T>(string name);
        bool DropCollection(string name);
    }
}
