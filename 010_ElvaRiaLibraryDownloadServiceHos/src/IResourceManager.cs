using System;
using System.IO;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Local copies of online resources (cover images), downloaded once and kept by their URI.
    /// </summary>
    public interface IResourceManager
    {
        /// <summary>
        /// The local copy, downloaded first when missing; null when it cannot be had.
        /// </summary>
        Stream GetResourceStream(Uri resourceUri);

        void DownloadResourceStream(Uri resourceUri);

        /// <summary>
        /// The local file of a downloaded resource, or null.
        /// </summary>
        string GetResourceLocalPath(Uri resourceUri);
    }
}
