/*
 * Sync metadata for a subtitle: adds a tracking code, a chapter checksum, a language and a file
 * size to the base fields.
 */
using ElvaRia.Upload.Components.DataStore.Primitives;

namespace ElvaRia.Upload.Components.DataStore.Models
{
    public class SubtitleSyncMetadata : BaseMetadata
    {
        public string TrackingCode { get; set; }

        public string ChapterChecksum { get; set; }

        public string Language { get; set; }

        public long FileSize { get; set; }

        public SubtitleSyncMetadata() : base()
        {
        }
    }
}
