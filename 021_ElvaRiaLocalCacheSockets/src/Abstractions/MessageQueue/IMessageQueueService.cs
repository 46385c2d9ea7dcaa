/*
 * Queues command data with an expiry and an optional creation time, and processes the queue
 * asynchronously.
 */
using System;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue
{
    public interface IMessageQueueService
    {
        Task ProcessQueuedMessages();
        void AddMessageToQueue(string commandData, DateTimeOffset expireOn, DateTimeOffset? dateCreated = null);
    }
}
