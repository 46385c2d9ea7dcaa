using System;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// The chapter FileStatus bits that binary deletion reads: set when the chapter's upload is complete
    /// (ready to delete its local binary) and when its binary has been deleted.
    /// </summary>
    [Flags]
    internal enum ChapterFileStatus
    {
        UploadComplete = 0x01,
        Delete = 0x10
    }
}
