using System;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Members combine with |, e.g. BinaryExists | CacheExists is 0x104; a new member needs an
    /// unused bit to stay distinct.
    /// </summary>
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
        AzureCacheSameContent = 0x1000000
    }
}
