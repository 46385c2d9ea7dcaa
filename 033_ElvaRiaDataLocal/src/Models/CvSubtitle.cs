using System.IO;

namespace ElvaRia.Data.Local.Models
{
    /// <summary>
    /// Subtitle file belonging to a chapter; it is null when SubtitleAvailable is false.
    /// </summary>
    public class CvSubtitle
    {
        /// <summary>
        /// File checksum
        /// </summary>
        public string Checksum { get; set; }

        /// <summary>
        /// File extension, include dot
        /// </summary>
        public string Extension { get; set; }

        /// <summary>
        /// File size
        /// </summary>
        public long FileSize { get; set; }

        /// <summary>
        /// File relative path
        /// </summary>
        public string Path { get; set; }
    }
}
