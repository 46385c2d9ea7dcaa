/*
 * Metadata for a single record whose Id is the fixed key exposed by StructureSyncKey; SyncDate is
 * stamped in UTC at construction.
 */
using ElvaRia.Upload.Components.DataStore.Primitives;
using System;

namespace ElvaRia.Upload.Components.DataStore.Models
{
    public class StructureSyncMetadata : BaseMetadata
    {
        private const string Key = "structuresync";

        public static string StructureSyncKey => Key;

        public StructureSyncMetadata() : base()
        {
            Id = Key;
            SyncDate = DateTime.UtcNow;
        }
    }
}
