/*
 * Chapter file details; ApproximateSize is the row's FileSize times 1024, and CvdbDataReader never
 * sets FileStatus.
 */
namespace ElvaRia.LocalCache.Manager.DataAccess.Models
{
    public class ChapterData : BaseData
    {
        public string FileExtension { get; set; }
        public string Checksum { get; set; }
        public LibraryFileStatus FileStatus { get; set; }

        public long ApproximateSize { get; set; }
    }
}
