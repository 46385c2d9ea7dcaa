/*
 * Holds the per-file data header page, which always has page id 0, and serializes it to and from
 * bytes. It keeps the file's fixed fields, a counter that hands out the file's relative data block
 * numbers, and up to MaxExtents extents inline. When those run out, more extents go to extent
 * pages made by CreateNextPage. The first of those pages is reached through NextExtentBlock, which
 * Right exposes as a PageIndex with chain index 1. GetBytes and Create must write and read the
 * fields in the same order and with the same types.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models
{
    public class OpfsDataHeader : OpfsBasePage, IExtentPage
    {
        public override int PageSize => Constants.DataHeaderPageSize;
        /// <summary>
        /// Header fields take 32 bytes: 4 magic, 4 FileId, 8 Length, 4 TotalDataBlocks, 4
        /// TotalExtentCount, 2 TotalExtentPages, 4 NextExtentBlock and 2 ExtentCount. The bytes up
        /// to offset 76 stay zero.
        /// </summary>
        private const int HeaderLength = 76; //Length of header before Extents
        
        public uint FileId { get; private set; }
        public long Length { get; set; }
        
        public uint TotalDataBlocks { get; private set; } //Total blocks allocated EXCLUDING this header, but including extents
        public uint TotalExtentCount { get; set; }
        public ushort TotalExtentPages { get; private set; }
        public uint NextExtentBlock { get; private set; }
        
        /// <summary>
        /// Computed from a fixed 4096, not from PageSize: (4096 - 76) / 12 = 335 inline extents.
        /// </summary>
        public const int MaxExtents = (4096-HeaderLength) / OpfsExtent.Length;
        public List<OpfsExtent> Extents { get; private set; } = new List<OpfsExtent>();
        public ushort ExtentCount => (ushort)Extents.Count;
        public bool IsFull => Extents.Count >= MaxExtents;
        public ushort Index { get; }
        
        /// <summary>
        /// Caches the value Right builds; it stays Empty until a right page exists.
        /// </summary>
        private PageIndex _pageIndex = PageIndex.Empty;
        
        public PageIndex Left => throw new NotSupportedException("Data header has no left page");
        /// <summary>
        /// NextExtentBlock 0 means there is no extent page, so Empty is returned. Otherwise it
        /// builds and caches PageIndex(1, NextExtentBlock), so a header loaded with block 7 reports
        /// (1, 7).
        /// </summary>
        public PageIndex Right {
            get {
                if (!_pageIndex.IsEmpty) return _pageIndex;
                if (NextExtentBlock == 0) return _pageIndex;
                _pageIndex = new PageIndex(1, NextExtentBlock);
                return _pageIndex;
            }
        }

        /// <summary>
        /// Unlike OpfsLinkedPage, this overwrites an existing link. It always records chain index
        /// 1, whatever page.Index is, and updates the cache so Right stays in step.
        /// </summary>
        public void SetRightPage(IOpfsLinkedPage page)
        {
            NextExtentBlock = page.PageId;
            _pageIndex = new PageIndex(1, page.PageId);
        }

        public void SetLeftPage(IOpfsLinkedPage page)
        {
            throw new NotSupportedException("Data header has no left page");
        }
        
        public OpfsDataHeader(uint fileId) : base(0)
        {
            FileId = fileId;
        }
        
        private OpfsDataHeader() : base(0) {}
        
        /// <summary>
        /// Pre-increments and returns the new total, so block numbers start at 1. With
        /// TotalDataBlocks at 4, the call returns 5.
        /// </summary>
        public uint GetNextDataBlock()
        {
            return TotalDataBlocks += 1;
        }
        
        /// <summary>
        /// The new page gets chain index TotalExtentPages + 1, so the first is 1, matching Right.
        /// Its block comes from the same counter as data blocks. Linking it is left to SetRightPage
        /// and SetLeftPage.
        /// </summary>
        public OpfsExtentPage CreateNextPage(int blockSize)
        {
            var entIndex = TotalExtentPages += 1;
            var extBlock = GetNextDataBlock();
            return new OpfsExtentPage(entIndex, extBlock, blockSize);
        }
        
        /// <summary>
        /// Starts a one-block extent owned by this header. It throws once 335 extents are present
        /// and does not change TotalExtentCount.
        /// </summary>
        public OpfsExtent CreateExtent(uint objectBlockIndex, uint startBlock)
        {
            if (IsFull) throw new OpfsException("Too many extents");
            var ext = new OpfsExtent
            {
                StartBlock = startBlock,
                BlockCount = 1,
                StartObjectBlockIndex = objectBlockIndex,
                Page = this
            };
            Extents.Add(ext);
            return ext;
        }
        
        public override byte[] GetBytes()
        {
            var bytes = new byte[PageSize];
            var writer = new ByteWriter(bytes);
            
            writer.Write(Constants.MagicNumbers.OpfsDataHeader);
            writer.Write(FileId);
            writer.Write(Length);
            
            writer.Write(TotalDataBlocks);
            writer.Write(TotalExtentCount);
            writer.Write(TotalExtentPages);
            writer.Write(NextExtentBlock);
            writer.Write(ExtentCount);

            writer.Seek(HeaderLength, SeekOrigin.Begin);
            
            ExtentHelper.WriteExtents(writer, Extents);
            
            return bytes;
        }
        
        /// <summary>
        /// Rejects bytes whose first uint is not the data header magic. PageId is forced to 0
        /// because the header is always page 0.
        /// </summary>
        public static OpfsDataHeader Create(byte[] bytes)
        {
            var reader = new ByteReader(bytes);
            
            var type = reader.ReadUInt32();
            
            if (type != Constants.MagicNumbers.OpfsDataHeader)
                throw new OpfsException("Invalid Block Header in OpfsDataHeader");

            var header = new OpfsDataHeader
            {
                PageId = 0,
                FileId = reader.ReadUInt32(),
                Length = reader.ReadInt64(),
                
                TotalDataBlocks = reader.ReadUInt32(),
                TotalExtentCount = reader.ReadUInt32(),
                TotalExtentPages = reader.ReadUInt16(),
                NextExtentBlock = reader.ReadUInt32(),
            };

            // ExtentCount follows NextExtentBlock, matching the order used by GetBytes.
            var extentCount = reader.ReadUInt16();

            reader.Seek(HeaderLength, SeekOrigin.Begin);
            
            header.Extents = ExtentHelper.ReadExtents(reader, extentCount, header);
            
            return header;
        }
    }
}
