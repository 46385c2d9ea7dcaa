using ElvaRia.LocalCache.Common.Data;

namespace ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue
{
    /// <summary>
    /// The LiteDB factory of the message queue's own database, told apart from the others in the container.
    /// </summary>
    public interface IMessageQueueLiteDbRepositoryFactory : ILiteDbRepositoryFactory
    {
    }
}
