/*
 * Stores queued messages: it adds them one at a time, returns all of them together and deletes a
 * batch by Guid.
 */
using System;
using System.Collections.Generic;

using ElvaRia.LocalCache.Sockets.Models.MessageQueue;

namespace ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue
{
    public interface IMessageQueueRepository
    {
        void Add(Message message);
        ICollection<Message> GetAllMessages();
        void DeleteMessages(IEnumerable<Guid> ids);
    }
}
