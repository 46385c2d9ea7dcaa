using System.IO;

namespace ElvaRia.Data.Local.Models
{
    /// <summary>
    /// One playable file of a video, ordered by Sequence.
    /// </summary>
    public class CvChapter
    {
        public long Id { get; set; }

        /// <summary>
        /// Video Id
        /// </summary>
        public long VideoId { get; set; }

        /// <summary>
        /// Chapter sequence
        /// </summary>
        public int Sequence { get; set; }

        /// <summary>
        /// Chapter duration
        /// </summary>
        public int Duration { get; set; }


        /// <summary>
        /// Title 
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// File Extension
        /// </summary>
        public string Extension { get; set; }

        /// <summary>
        /// File size
        /// </summary>
        public long FileSize { get; set; }
        
        /// <summary>
        /// File status
        /// </summary>
        public int FileStatus { get; set; }

        /// <summary>
        /// File Permission
        /// </summary>
        public int Permission { get; set; }

        /// <summary>
        /// is Subtitile availiable
        /// </summary>
        public bool SubtitleAvailable { get; set; }

        /// <summary>
        /// Chapter file checksum
        /// </summary>
        public string Checksum { get; set; }

        /// <summary>
        /// Chapter file relative path
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Subtitle
        /// </summary>
        public CvSubtitle SubtitleFile { get; set; }
    }
}
