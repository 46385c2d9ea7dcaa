/*
 * Persists queued messages in the LiteDB collection named messages, fetched from the factory on
 * every call. Messages are inserted under their own Id, read back all at once as a list, and
 * removed in bulk by Id; disposing the repository disposes the factory.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.MessageQueue;

using LiteDB;

namespace ElvaRia.LocalCache.Sockets.Implementations.MessageQueue
{
    public class MessageQueueRepository : IMessageQueueRepository
    {
        const string CollectionName = "messages";

        readonly IMessageQueueLiteDbRepositoryFactory _factory;

        public MessageQueueRepository(IMessageQueueLiteDbRepositoryFactory factory)
        {
            _factory = factory;
        }

        public void Add(Message message)
        {
            ILiteCollection<Message> col = GetCollection();

            col.EnsureIndex(m => m.Id);
            // Passing Id explicitly makes it the document key, so adding a message whose Id is
            // already stored fails in LiteDB.
            col.Insert(message.Id, message);
        }

        public ICollection<Message> GetAllMessages()
        {
            return GetCollection().FindAll().ToList();
        }

        public void DeleteMessages(IEnumerable<Guid> ids)
        {
            GetCollection().DeleteMany(m => ids.Contains(m.Id));
        }

        private ILiteCollection<Message> GetCollection() => _factory.GetCollection<Message>(CollectionName);

        public void Dispose()
        {
            _factory?.Dispose();
        }
    }
}
