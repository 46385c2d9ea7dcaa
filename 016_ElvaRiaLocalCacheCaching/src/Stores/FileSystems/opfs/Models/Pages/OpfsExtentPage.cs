/*
 * An overflow page of extents in a left/right linked chain, with one block as its size. The header
 * holds the magic, chain index, page id, both links (6 bytes each) and the extent count. That is
 * 24 bytes, with the extents starting at offset 32.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public class OpfsExtentPage : OpfsLinkedPage, IExtentPage
    {
        public const int HeaderLength = 32;
        private readonly int _maxExtents;
        public override int PageSize { get; }
        public ushort ExtentCount => (ushort) Extents.Count;
        /// <summary>
        /// Exact equality works because CreateExtent adds one extent at a time and refuses once the
        /// count reaches the maximum.
        /// </summary>
        public bool IsFull => Extents.Count == _maxExtents;
        public List<OpfsExtent> Extents { get; private set; }

        public OpfsExtentPage(ushort index, uint pageId, int blockSize) : base(index, pageId)
        {
            PageSize = blockSize;
            // Twelve slots are held back. With a 4096 block: (4096 - 32) / 12 = 338, minus 12
            // gives 326 extents.
            _maxExtents = (blockSize - HeaderLength) / OpfsExtent.Length - 12; //Some buffer space for the temp extents
            Extents = new List<OpfsExtent>();
        }
        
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
            
            writer.Write(Constants.MagicNumbers.OpfsExtentPage);
            writer.Write(Index);
            writer.Write(PageId);
            
            writer.Write(Left.GetBytes());
            writer.Write(Right.GetBytes());
            
            writer.Write(ExtentCount);
            writer.Seek(HeaderLength, SeekOrigin.Begin);
            ExtentHelper.WriteExtents(writer, Extents);

            return bytes;
        }
        
        /// <summary>
        /// blockSize must match the size used when writing, because it sets PageSize and the
        /// capacity. Reading the index and page id into the constructor relies on C# evaluating
        /// arguments left to right.
        /// </summary>
        public static OpfsExtentPage Create(byte[] bytes, int blockSize)
        {
            var reader = new ByteReader(bytes);
            var type = reader.ReadUInt32();
            
            if (type != Constants.MagicNumbers.OpfsExtentPage)
                throw new OpfsException("Invalid Block Header in OpfsExtentPage");
            
            var page = new OpfsExtentPage(reader.ReadUInt16(), reader.ReadUInt32(), blockSize)
            {
                Left = new PageIndex(reader.ReadBytes(6)),
                Right = new PageIndex(reader.ReadBytes(6)),
            };

            var extentCount = reader.ReadUInt16();

            reader.Seek(HeaderLength, SeekOrigin.Begin);
            
            page.Extents = ExtentHelper.ReadExtents(reader, extentCount, page);

            return page;
        }
    }
    
    
}
