/*
 * Supplies the message queue's LiteDB storage by passing the given path and the fixed file name
 * queue.db to the shared factory base.
 */
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;

namespace ElvaRia.LocalCache.Sockets.Implementations.MessageQueue
{
    public class MessageQueueLiteDbRepositoryFactory : LiteDbRepositoryFactory, IMessageQueueLiteDbRepositoryFactory
    {
        public MessageQueueLiteDbRepositoryFactory(string path) : base(path, "queue.db") { }
    }
}
