/*
 * A file's entry in an index-file page: its id and size, stored in a 20-byte slot. GetBytes writes
 * only 12 bytes (4 id, 8 size), so the last 8 stay zero.
 */
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    public class OpfsIndexFile
    {
        public const int Length = 20;
        /// <summary>
        /// This sentinel stands for a free slot on disk. WriteFiles writes it for null slots, and
        /// ReadFiles turns it back into null.
        /// </summary>
        public static OpfsIndexFile Empty = new OpfsIndexFile {FileId = uint.MaxValue, Size = long.MaxValue};
        public uint FileId { get; set; }
        public long Size { get; set; }
        internal IOpfsPage Page { get; set; }

        internal bool IsEmpty => (FileId == uint.MaxValue) && (Size == long.MaxValue);

        public byte[] GetBytes()
        {
            var bytes = new byte[Length];
            var writer = new ByteWriter(bytes);
            
            writer.Write(FileId);
            writer.Write(Size);
            
            return bytes;
        }
        
        public static OpfsIndexFile Create(byte[] bytes)
        {
            var reader = new ByteReader(bytes);
            
            return new OpfsIndexFile
            {
                FileId = reader.ReadUInt32(),
                Size = reader.ReadInt64(),
            };
        }
    }
}
