/*
 * Flag set describing a chapter's stored file state; values combine with bitwise OR. Later names
 * alias earlier values, and the members from 0x20 on fill the remaining single bits, so every bit
 * from 0x01 to 0x8000000 is named and their union is 0x0FFFFFFF.
 */
using System;

namespace ElvaRia.Library.Components
{
    [Flags]
    public enum LibraryFileStatus
    {
        /// <summary>
        /// Nothing to do
        /// </summary>
        Unknown = 0x00,

        /// <summary>
        /// There are some source binaries that should be deleted
        /// </summary>
        BinaryDeleteRequired = 0x01,
        BinaryBackupExists = 0x02,
        BinaryExists = 0x04,
        BinaryDeleteFailed = 0x08,
        BinaryDeleted = 0x10,

        CacheExists = 0x100,
        CacheBinarySameContent = 0x1000,

        AzureExists = 0x10000,
        AzureBinarySameContent = 0x100000,
        AzureCacheSameContent = 0x1000000,

        // Names the library host and the upload forms use for the states above.
        None = Unknown,
        Zero = Unknown,
        Undefined = Unknown,
        /// <summary>
        /// Each alias equals its target, so parsing ReadyToDelete yields BinaryDeleteRequired's
        /// value; ToString on such a value may return either name.
        /// </summary>
        ReadyToDelete = BinaryDeleteRequired,
        AllBinariesDeletedFailed = BinaryDeleteFailed,
        ExistsInLocalCache = CacheExists,
        ExistsInAzure = AzureExists,
        LocalCacheContentIsIdenticalToBinary = CacheBinarySameContent,
        AzureContentIsIdenticalToBinary = AzureBinarySameContent,

        /// <summary>
        /// Single bits not taken by the members above; together the two groups leave no bit below
        /// 0x10000000 unnamed.
        /// </summary>
        BinaryBackupContent = 0x20,
        BinaryCacheContentByServer = 0x40,
        BinaryMigrated = 0x80,
        CachedLocally = 0x200,
        DeletedByProcedure = 0x400,
        DeletionInProgress = 0x800,
        ExistsInSqlServerLibraryContent = 0x2000,
        FilesDeleted = 0x4000,
        InitialFinalized = 0x8000,
        IsCheckedFromAzureCacheContentByServer = 0x20000,
        IsCheckedFromAzureStorageLocation = 0x40000,
        Linked = 0x80000,
        MasterMediaFileSizeExceedLimit = 0x200000,
        NotPresent = 0x400000,
        Ready = 0x800000,
        RealFile = 0x2000000,
        Removed = 0x4000000,
        ValidatedByBinaryContentFromServer = 0x8000000
    }
}
