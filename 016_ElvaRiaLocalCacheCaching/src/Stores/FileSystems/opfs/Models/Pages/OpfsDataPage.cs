/*
 * Wraps one block of file content. Create copies a slice of the caller's buffer into a zeroed
 * block-sized array at blockOffset and cuts it off at the block's end.
 */
using System;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public class OpfsDataPage : OpfsBasePage
    {
        private readonly byte[] _bytes;
        
        private OpfsDataPage(uint pageId, byte[] bytes, int pageSize) : base(pageId)
        {
            PageSize = pageSize;
            _bytes = bytes;
        }
        
        public override byte[] GetBytes()
        {
            return _bytes;
        }
        
        public static OpfsDataPage Create(uint pageId, int blockOffset, byte[] bytes, int offset, int count, int blockSize)
        {
            var newBytes = new byte[blockSize];
            // With blockSize 4096, blockOffset 4000 and count 200, only 96 bytes are copied. The
            // caller carries the rest into the next block.
            var newLength = Math.Min(count, newBytes.Length - blockOffset);
            Buffer.BlockCopy(bytes, offset, newBytes, blockOffset, newLength);
            
            return new OpfsDataPage(pageId, newBytes, blockSize);
        }

        public override int PageSize { get; }
    }
}
