using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    /// <summary>
    /// Serialized as three uints, 12 bytes, in the order StartBlock, BlockCount,
    /// StartObjectBlockIndex.
    /// </summary>
    public class OpfsExtent
    {
        public const int Length = 12;
        //Start Block in Data
        public uint StartBlock { get; set; }
        //Extent Length in Blocks
        public uint BlockCount { get; set; }
        //Start Block in Relation to the whole File
        
        /* Example
         * Block Size = 10
         * File 43 Chars Long = 5 Blocks
         * Extent A: Block 1 Relative To File Block 1
         * Extent B: Block 2 Relative To File Block 4 (2 blocks * 10) + 1
         * Extent C: Block 3 Relative To File Block 7 (3 blocks + 2 blocks * 10) + 1
         */
        public uint StartObjectBlockIndex { get; set; }
        /// <summary>
        /// BlockCount must be at least 1. At 0, BlockCount - 1 wraps to uint.MaxValue. Example:
        /// start 5 with count 3 gives end 7.
        /// </summary>
        public uint EndObjectBlockIndex => StartObjectBlockIndex + (BlockCount - 1);
        public uint EndBlock => StartBlock + (BlockCount - 1);

        /// <summary>
        /// Not serialized. It is set when the extent is created or read back, so the owning page
        /// can be found.
        /// </summary>
        internal IExtentPage Page { get; set; }

        public byte[] GetBytes()
        {
            var bytes = new byte[Length];
            var writer = new ByteWriter(bytes);
            
            writer.Write(StartBlock);
            writer.Write(BlockCount);
            writer.Write(StartObjectBlockIndex);
            
            return bytes;
        }
        
        public static OpfsExtent Create(byte[] bytes)
        {
            var reader = new ByteReader(bytes);
            
            return new OpfsExtent
            {
                StartBlock = reader.ReadUInt32(),
                BlockCount = reader.ReadUInt32(),
                StartObjectBlockIndex = reader.ReadUInt32()
            };
        }
    }
}
