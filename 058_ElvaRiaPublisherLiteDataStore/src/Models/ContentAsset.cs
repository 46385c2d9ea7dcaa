/*
 * Holds one stored asset record, tying an asset number to one subject.
 */
using LiteDB;

namespace ElvaRia.Publisher.LiteDataStore.Models
{
    public class ContentAsset
    {
        public ObjectId Id { get; set; }
        public ulong AssetId { get; set; }
        public ContentSubject Subject { get; set; }
    }
}
