using System.IO;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    /// <summary>
    /// Bitmap Page for the Opfs
    /// </summary>
    public class OpfsBitmapPage : OpfsLinkedPage
    {
        /// <summary>
        /// Length of the page before the bitmap begins
        /// </summary>
        public const int HeaderLength = 32;
        
        /// <summary>
        /// Size of the page
        /// </summary>
        public override int PageSize => 4096;
        
        /// <summary>
        /// Bitmap Instance
        /// </summary>
        public Bitmap Bitmap;
        
        /// <summary>
        /// Creates a new instance of the <see cref="OpfsBitmapPage"/>
        /// </summary>
        public OpfsBitmapPage(ushort index, uint pageId) : base(index, pageId)
        {
            // 4064 is the 4096-byte page minus HeaderLength (32), so the bitmap fills the rest of
            // the page.
            Bitmap = new Bitmap(4064u);
        }
        
        /// <summary>
        /// Maximum amount of bits for this page
        /// </summary>
        public static int BitCount => (int) Bitmap.GetCount(4064);
        
        /// <summary>
        /// Returns the bytes for writing to disk
        /// </summary>
        public override byte[] GetBytes()
        {
            var bytes = new byte[4096];
            var writer = new ByteWriter(bytes);

            // Header is tag, index, pageId, left and right: 22 bytes, padded to HeaderLength.
            writer.Write(Constants.MagicNumbers.OpfsBitmapPage);
            writer.Write(Index);
            writer.Write(PageId);
            writer.Write(Left.GetBytes());
            writer.Write(Right.GetBytes());
            
            Bitmap.Write(bytes, HeaderLength);
            return bytes;
        }

        /// <summary>
        /// Creates a new instance of <see cref="OpfsBitmapPage"/> with bytes from disk
        /// </summary>
        public static OpfsBitmapPage Create(byte[] bytes)
        {
            var reader = new ByteReader(bytes);
            var type = reader.ReadUInt32();
            
            if (type != Constants.MagicNumbers.OpfsBitmapPage)
                throw new OpfsException("Invalid Block Header in OpfsBitmapPage");
            
            // Constructor arguments are evaluated before the initializer assignments, so the reads
            // run index, pageId, left, right. That matches the write order.
            var page = new OpfsBitmapPage(reader.ReadUInt16(), reader.ReadUInt32())
            {
                Left = new PageIndex(reader.ReadBytes(6)),
                Right = new PageIndex(reader.ReadBytes(6))
            };
            reader.Seek(HeaderLength, SeekOrigin.Begin);

            // Everything after offset 32 is the bitmap: 4064 bytes for a 4096-byte page.
            page.Bitmap = Bitmap.Create(reader.ReadToEnd());

            return page;
        }
    }
}
