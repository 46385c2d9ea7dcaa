using System;

namespace ElvaRia.LocalCache.Manager.DataAccess.Models
{
    #region enum LibraryFileStatus
    /// <summary>
    /// Flags are powers of two so they combine with | and are tested with HasFlag. Binary states
    /// use 1 to 16, cache 256 and 4096, and remote storage 65536 and up. Unknown is 0, so
    /// HasFlag(Unknown) is always true and cannot test for "unchecked"; compare with == instead.
    /// </summary>
    [Flags]
    public enum LibraryFileStatus
    {
        /// <summary>
        /// Unchecked.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// Indicates a files has an old version of file and we need to delete its content.
        /// </summary>
        BinaryDeleteRequired = 1,

        /// <summary>
        /// Indicates there is backup copy of content file.
        /// </summary>
        BinaryBackupExists = 2,

        /// <summary>
        /// Indicates local binary data exists.
        /// </summary>
        BinaryExists = 4,

        /// <summary>
        /// Indicates a content file still exists after a removal
        /// </summary>
        BinaryDeleteFailed = 8,

        /// <summary>
        /// Indicates a content file has been removed.
        /// </summary>
        BinaryDeleted = 16,


        /// <summary>
        /// Indicates corresponding video cache exist.
        /// </summary>
        CacheExists = 256,


        /// <summary>
        /// Indicates local cache exists and it has the same contents as local content file.
        /// </summary>
        CacheBinarySameContent = 4096,



        /// <summary>
        /// Indicates binary content exist in Azure without URI access.
        /// </summary>
        AzureExists = 65536,

        /// <summary>
        /// Indicates same contents exist locally and in Azure without URI access.
        /// </summary>
        AzureBinarySameContent = 1048576,

        /// <summary>
        /// Indicates same contents exist in local cache and in Azure without URI access.
        /// </summary>
        AzureCacheSameContent = 16777216,


    }
    #endregion
}
