/*
 * Base of the file events: holds the affected cache item's Guid, set once at construction, beside
 * the event ID.
 */
using System;
using ElvaRia.Eventer;
using ElvaRia.LocalCache.Common.Models;

namespace ElvaRia.LocalCache.Common.Events.File
{
    public abstract class FileEvent : Event
    {
        public Guid CacheItemId { get; }

        protected FileEvent(Guid cacheItemId, EventId eventId) : base(eventId)
        {
            CacheItemId = cacheItemId;
        }
    }
}
