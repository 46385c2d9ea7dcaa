/*
 * Describes one chapter of a video: identity, checksum, length in seconds, and for each of five
 * resolutions a flag and a URL.
 */
namespace ElvaRia.Library.Api.Client
{
    public class Chapter
    {
        #region Public Properties

        public string Id { get; set; }

        public string Title { get; set; }

        public string CheckSum { get; set; }

        public long DurationInSec { get; set; }

        /// <summary>
        /// Each Has flag and its Url are set separately; nothing here keeps the two in step.
        /// </summary>
        public bool Has240p { get; set; }

        public bool Has360p { get; set; }

        public bool Has480p { get; set; }

        public bool Has720p { get; set; }

        public bool Has1080p { get; set; }

        public string Url240p { get; set; }

        public string Url360p { get; set; }

        public string Url480p { get; set; }

        public string Url720p { get; set; }

        public string Url1080p { get; set; }

        #endregion Public Properties
    }
}
