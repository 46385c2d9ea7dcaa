/*
 * Holds one stored subject record: its document id, number and name.
 */
using LiteDB;

namespace ElvaRia.Publisher.LiteDataStore.Models
{
    public class ContentSubject
    {
        public ObjectId Id { get; set; }
        public ulong SubjectId { get; set; }
        public string SubjectName { get; set; }
    }
}
