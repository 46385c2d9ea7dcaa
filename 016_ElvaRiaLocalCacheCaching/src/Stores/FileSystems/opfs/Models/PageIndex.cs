using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    /// <summary>
    /// Index of a page in the Opfs.
    /// <list type="number">
    /// <item>Bitmap Page</item>
    /// <item>File Page</item>
    /// </list>
    /// </summary>
    public struct PageIndex
    {
        /// <summary>
        /// Both fields at their max values mean "no link". default(PageIndex) is (0, 0), which
        /// IsEmpty reports as false.
        /// </summary>
        public static PageIndex Empty = new PageIndex(ushort.MaxValue, uint.MaxValue);

        
        /// <summary>
        /// Index of the page
        /// </summary>
        public ushort Index { get; }
        /// <summary>
        /// Page ID of the page
        /// </summary>
        public uint PageId { get; }
        
        /// <summary>
        /// Returns true if the PageIndex is empty aka the default value
        /// </summary>
        public bool IsEmpty => Index == ushort.MaxValue && PageId == uint.MaxValue;

        /// <summary>
        /// Creates a new instance of the <see cref="PageIndex"/> with the bytes for writing to the disk
        /// </summary>
        public byte[] GetBytes()
        {
            // ushort index plus uint page id gives 6 bytes.
            var bytes = new byte[6];
            var writer = new ByteWriter(bytes);
            writer.Write(Index);
            writer.Write(PageId);
            return bytes;
        }
        
        /// <summary>
        /// Create a page index for a certain pageId and index
        /// </summary>
        public PageIndex(ushort index, uint pageId)
        {
            Index = index;
            PageId = pageId;
        }
        
        /// <summary>
        /// Creates a page index from a byte array
        /// </summary>
        public PageIndex(byte[] bytes)
        {
            // Must be exactly the 6 bytes that GetBytes produces.
            if (bytes.Length != 6)
                throw new OpfsException("PageIndex is 6 bytes");
            
            var reader = new ByteReader(bytes);
            Index = reader.ReadUInt16();
            PageId = reader.ReadUInt32();
        }
    }
}
