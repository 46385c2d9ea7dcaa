/*
 * Common fields for stored sync metadata: a record Id, a checksum and an optional sync date.
 */
using System;

namespace ElvaRia.Upload.Components.DataStore.Primitives
{
    public class BaseMetadata
    {
        public string Id { get; set; }
        public string Checksum { get; set; }
        public DateTime? SyncDate { get; set; }
    }
}
