/*
 * Data contract for a chapter as stored, named chapter on the wire. FileStatus is a raw int;
 * DatabaseResultConverter masks it down to defined LibraryFileStatus bits when reading.
 */
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "chapter")]
    public class DatabaseChapterResult
    {
        [DataMember(Name = "parentId")]
        public int ParentId { get; set; }

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "fileExtension")]
        public string FileExtension { get; set; }

        [DataMember(Name = "checksum")]
        public string Checksum { get; set; }

        [DataMember(Name = "fileStatus")]
        public int FileStatus { get; set; }

    }
}
