/*
 * File event for a deleted cache item, always tagged with EventIds.FileDeleted (ID 201).
 */
using System;

namespace ElvaRia.LocalCache.Common.Events.File
{
    public class FileDeleteEvent : FileEvent
    {
        public FileDeleteEvent(Guid cacheItemId) : base(cacheItemId, EventIds.FileDeleted)
        {
        }
    }
}
