namespace ElvaRia.LocalCache.Caching.Stores
{
    /// <summary>
    /// Container class for statistics about the file system
    /// </summary>
    public class FileSystemStats
    {
        /// <summary>
        /// Number of unallocated bytes in the file system
        /// </summary>
        public long BytesFree { get; set; }

        /// <summary>
        /// Number of allocated bytes in the file system
        /// </summary>
        public long BytesUsed { get; set; }

        /// <summary>
        /// Number of file objects currently in the file system
        /// </summary>
        public long ObjectCount { get; set; }

        /// <summary>
        /// Defined max size of the cache
        /// </summary>
        public ulong MaxSize { get; set; }   
    }
}
