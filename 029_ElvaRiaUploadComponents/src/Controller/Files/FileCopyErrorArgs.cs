using System;

using System.Security.Permissions;

namespace ElvaRia.Upload.Components.Controller.Files
{
    /// <summary>
    /// Represents error occurred while copying file.
    /// </summary>
    public class FileCopyErrorArgs : EventArgs
    {
        /// <summary>
        /// Gets or sets the message to be set to the error.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Gets or sets the exception that caused the file copy operation to fail.
        /// </summary>
        public Exception Error { get; set; }
    }
}
