using System;

using System.Security.Permissions;

namespace ElvaRia.Upload.Components.Controller.Files
{
    /// <summary>
    /// Represents a chuck data has been transfered from source to destination.
    /// </summary>
    public class FileCopyProgressChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets or set the size of the file to be copied.
        /// </summary>
        public long TotalBytesToCopy { get; set; }

        /// <summary>
        /// Gets or sets the amount of bytes that have been copied already.
        /// </summary>
        public long BytesCopied { get; set; }

        /// <summary>
        /// Gets or sets the amount of data have been copied. 0 &lt;= ProgressPercentage &lt;= 100
        /// </summary>
        public int ProgressPercentage { get; set; }
    }
}
