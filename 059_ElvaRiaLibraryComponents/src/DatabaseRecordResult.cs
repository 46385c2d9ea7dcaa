/*
 * Data contract for a record as stored, named record on the wire, with its object type, tracking
 * code and nested chapters; the converters copy the scalars but not Chapters.
 */
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "record")]
    public class DatabaseRecordResult
    {
        [DataMember(Name = "parentId")]
        public int ParentId { get; set; }

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "objectType")]
        public int ObjectType { get; set; }

        [DataMember(Name = "trackingCode")]
        public string TrackingCode { get; set; }

        [DataMember(Name = "chapters")]
        public DatabaseChapterResult[] Chapters { get; set; }
    }
}
