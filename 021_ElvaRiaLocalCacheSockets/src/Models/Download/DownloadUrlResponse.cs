using System.Collections.Generic;

namespace ElvaRia.LocalCache.Sockets.Models.Download
{
    /// <summary>
    /// A response with all links from a specified job
    /// </summary>
    public class DownloadUrlResponse
    {
        /// <summary>
        /// When IsError is true, ErrorMessage explains the failure and Urls may not be usable.
        /// </summary>
        public IEnumerable<string> Urls { get; set; }
        public bool IsError { get; set; }
        public string ErrorMessage { get; set; }
    }
}
