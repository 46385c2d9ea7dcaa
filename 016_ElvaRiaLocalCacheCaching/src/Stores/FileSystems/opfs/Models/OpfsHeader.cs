/*
 * Holds the root header page (page id 0), which stores the store's block size, size limits, object
 * and byte counters, and the bounds of two page chains: bitmap pages and index-file pages. Both
 * chains take block numbers from one counter, LastUsedBlock, so blocks are handed out in
 * increasing order and never reused. CreateNew sets up the minimal layout, and GetBytes and Create
 * must keep the same field order.
 */
using System;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    public class OpfsHeader : OpfsRootPage
    {
        public int DataBlockSize { get; private set; }
        public ulong UsedBytes { get; private set; }
        public ulong MaxSize { get; set; }
        public uint ObjectCount { get; set; }
        public uint LastUsedBlock { get; private set; }
        public ushort BitmapPageCount { get; private set; }
        public uint FirstBitmapPage { get; private set; }
        public uint LastBitmapPage { get; private set; }
        public ushort FilePageCount { get; private set; }
        public uint FirstFilePage { get; private set; }
        public uint LastFilePage { get; private set; }

        public PageIndex BitmapPageStart => new PageIndex(0, FirstBitmapPage);
        /// <summary>
        /// A chain's last page has index count - 1. The count-0 case throws instead of wrapping to
        /// 65535. With a count of 3, this returns (2, LastBitmapPage).
        /// </summary>
        public PageIndex BitmapPageEnd => BitmapPageCount == 0 ? 
            throw new OverflowException("Cannot get BitmapPageEnd. BitmapPageCount is 0") : 
            new PageIndex((ushort)(BitmapPageCount-1), LastBitmapPage);
        
        public PageIndex FilePageStart => new PageIndex(0, FirstFilePage);
        public PageIndex FilePageEnd => FilePageCount == 0 ? 
            throw new OverflowException("Cannot get FilePageEnd. FilePageCount is 0") : 
            new PageIndex((ushort)(FilePageCount-1), LastFilePage);
        
        /// <summary>
        /// Takes a signed delta. A negative value subtracts its magnitude, so -100 lowers UsedBytes
        /// by 100.
        /// </summary>
        public void UpdateUsedBytes(long bytes)
        {
            if (bytes < 0)
                UsedBytes -= (ulong) -bytes;
            else
                UsedBytes += (ulong) bytes;
        }

        /// <summary>
        /// Only the fields are written. The rest of the RootPageSize buffer stays zero.
        /// </summary>
        public override byte[] GetBytes()
        {
            var bytes = new byte[PageSize];
            var writer = new ByteWriter(bytes);
            
            writer.Write(Constants.MagicNumbers.OpfsHeader);
            writer.Write(DataBlockSize);
            writer.Write(UsedBytes);
            writer.Write(MaxSize);
            writer.Write(ObjectCount);
            writer.Write(LastUsedBlock);
            writer.Write(BitmapPageCount);
            writer.Write(FirstBitmapPage);
            writer.Write(LastBitmapPage);
            writer.Write(FilePageCount);
            writer.Write(FirstFilePage);
            writer.Write(LastFilePage);
            
            return bytes;
        }

        /// <summary>
        /// PageId is not read: the private constructor already fixes it at 0.
        /// </summary>
        public static OpfsHeader Create(byte[] bytes)
        {
            var reader = new ByteReader(bytes);
            
            var type = reader.ReadUInt32();
            
            if (type != Constants.MagicNumbers.OpfsHeader)
                throw new OpfsException("Invalid Block Header in OpfsHeader");
            
            var header = new OpfsHeader
            {
                DataBlockSize = reader.ReadInt32(),
                UsedBytes = reader.ReadUInt64(),
                MaxSize = reader.ReadUInt64(),
                ObjectCount = reader.ReadUInt32(),
                LastUsedBlock = reader.ReadUInt32(),
                BitmapPageCount = reader.ReadUInt16(),
                FirstBitmapPage = reader.ReadUInt32(),
                LastBitmapPage = reader.ReadUInt32(),
                FilePageCount = reader.ReadUInt16(),
                FirstFilePage = reader.ReadUInt32(),
                LastFilePage = reader.ReadUInt32()
            };
            
            return header;
        }
        
        /// <summary>
        /// Raises the chain count and takes the next shared block as the new last page.
        /// FirstBitmapPage is unchanged. With LastUsedBlock at 2, this returns 3 and the count
        /// becomes 2.
        /// </summary>
        internal uint GetNextBitmapBlock()
        {
            BitmapPageCount += 1;
            var block = GetNextBlock();
            LastBitmapPage = block;
            return block;
        }
        
        internal uint GetNextFileBlock()
        {
            FilePageCount += 1;
            var block = GetNextBlock();
            LastFilePage = block;
            return block;
        }
        
        /// <summary>
        /// Monotonic allocator shared by both chains. Freed blocks are never handed out again here.
        /// </summary>
        private uint GetNextBlock()
        {
            var block = LastUsedBlock + 1;
            LastUsedBlock = block;
            return block;

        }

        private OpfsHeader() : base(0) {}

        /// <summary>
        /// Block 0 is this header, block 1 is the first bitmap page and block 2 is the first
        /// index-file page. The next allocation therefore returns 3.
        /// </summary>
        public static OpfsHeader CreateNew(ulong maxSize, int blockSize)
        {
            return new OpfsHeader
            {
                MaxSize = maxSize,
                UsedBytes = 0,
                ObjectCount = 0,
                DataBlockSize = blockSize,
                
                LastUsedBlock = 2, //Minimum 3 Blocks (file 0, index), extended as iy is in use

                BitmapPageCount = 1,
                FirstBitmapPage = 1,
                LastBitmapPage = 1,
                
                FilePageCount = 1,
                FirstFilePage = 2,
                LastFilePage = 2
            };
        }
    }
}
