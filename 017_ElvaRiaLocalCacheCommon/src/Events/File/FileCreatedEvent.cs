/*
 * File event for a newly created cache item, always tagged with EventIds.FileCreated (ID 200).
 */
using System;
using ElvaRia.LocalCache.Common.Models;

namespace ElvaRia.LocalCache.Common.Events.File
{
    public class FileCreatedEvent : FileEvent
    {
        public FileCreatedEvent(Guid cacheItemId) : base(cacheItemId, EventIds.FileCreated)
        {
        }
    }
}
