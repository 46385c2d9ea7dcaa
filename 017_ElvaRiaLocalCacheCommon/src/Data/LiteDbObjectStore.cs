using System;
using System.Collections.Generic;
using System.Linq;
using LiteDB;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.Common.Data
{
    /// <summary>
    /// IObjectStore over three LiteDB collections (values, hash fields, set members); each value
    /// is kept as JSON under its key, and hash fields and set members carry their parent key.
    /// </summary>
    public class LiteDbObjectStore : IObjectStore
    {
        private const string ObjectsCollection = "objects";
        private const string HashesCollection = "hashes";
        private const string SetsCollection = "sets";
        private const char Separator = '\u001f';
        private readonly ILiteDbRepositoryFactory _factory;
        private readonly object _lock = new object();

        public LiteDbObjectStore(ILiteDbRepositoryFactory factory)
        {
            _factory = factory;
        }

        public T Get<T>(string key)
        {
            TryGetValue(key, out T value);
            return value;
        }

        public bool TryGetValue<T>(string key, out T value)
        {
            var doc = Locked(() => _factory.GetCollection(ObjectsCollection).FindById(key));
            value = doc == null ? default(T) : FromJson<T>(doc);
            return doc != null;
        }

        /// <summary>
        /// Throws when the key already exists.
        /// </summary>
        public void Add<T>(string key, T value) => Locked(() => _factory.GetCollection(ObjectsCollection).Insert(Document(key, key, value)));

        public void Set<T>(string key, T value) => Locked(() => _factory.GetCollection(ObjectsCollection).Upsert(Document(key, key, value)));

        public bool Update<T>(string key, T value) => Locked(() => _factory.GetCollection(ObjectsCollection).Update(Document(key, key, value)));

        public void Delete(string key) => Locked(() => _factory.GetCollection(ObjectsCollection).Delete(key));

        public bool Exists(string key) => Locked(() => _factory.GetCollection(ObjectsCollection).FindById(key) != null);

        public void HashAdd<T>(string key, string field, T value)
        {
            var doc = Document(key + Separator + field, key, value);
            doc["f"] = field;
            Locked(() => _factory.GetCollection(HashesCollection).Upsert(doc));
        }

        public bool HashDelete(string key) => Locked(() => _factory.GetCollection(HashesCollection).DeleteMany(Query.EQ("k", key))) > 0;

        public bool HashDelete<T>(string key, string field) => Locked(() => _factory.GetCollection(HashesCollection).Delete(key + Separator + field));

        public int HashCount(string key) => Locked(() => _factory.GetCollection(HashesCollection).Count(Query.EQ("k", key)));

        public bool HashTryGetValue<T>(string key, string field, out T value)
        {
            var doc = Locked(() => _factory.GetCollection(HashesCollection).FindById(key + Separator + field));
            value = doc == null ? default(T) : FromJson<T>(doc);
            return doc != null;
        }

        public Dictionary<string, T> HashGetMembers<T>(string key)
        {
            return Locked(() => _factory.GetCollection(HashesCollection).Find(Query.EQ("k", key)).ToList())
                .ToDictionary(d => d["f"].AsString, FromJson<T>);
        }

        public void SetAdd<T>(string key, T value) => Locked(() => _factory.GetCollection(SetsCollection).Upsert(Document(SetMemberId(key, value), key, value)));

        public bool SetContains<T>(string key, T value) => Locked(() => _factory.GetCollection(SetsCollection).FindById(SetMemberId(key, value)) != null);

        public HashSet<T> SetGetMembers<T>(string key)
        {
            return new HashSet<T>(Locked(() => _factory.GetCollection(SetsCollection).Find(Query.EQ("k", key)).ToList()).Select(FromJson<T>));
        }

        public bool SetDelete<T>(string key, T value) => Locked(() => _factory.GetCollection(SetsCollection).Delete(SetMemberId(key, value)));

        public int SetCount<T>(string key) => Locked(() => _factory.GetCollection(SetsCollection).Count(Query.EQ("k", key)));

        private static string SetMemberId<T>(string key, T value) => key + Separator + JsonConvert.SerializeObject(value);

        private static BsonDocument Document<T>(string id, string key, T value)
        {
            return new BsonDocument { ["_id"] = id, ["k"] = key, ["v"] = JsonConvert.SerializeObject(value) };
        }

        private static T FromJson<T>(BsonDocument doc) => JsonConvert.DeserializeObject<T>(doc["v"].AsString);

        private TResult Locked<TResult>(Func<TResult> func)
        {
            lock (_lock)
                return func();
        }
    }
}
