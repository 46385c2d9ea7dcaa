namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    /// <summary>
    /// Stats for the Opfs
    /// </summary>
    public class OpfsStats
    {
        /// <summary>
        /// Total amount of objects
        /// </summary>
        public ulong ObjectCount { get; set; }
        /// <summary>
        /// Max possible size of Opfs
        /// </summary>
        public ulong MaxSize { get; set; }
        /// <summary>
        /// Bytes used inside Opfs
        /// </summary>
        public ulong UsedBytes { get; set; }
        /// <summary>
        /// Free bytes in Opfs
        /// </summary>
        public ulong FreeBytes { get; set; }
    }
}
