/*
 * Byte store read and written by absolute position or by uint block id, with async and sync block
 * reads, async flushing and a settable length.
 */
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Caching.Stores
{
    public interface IBlockStore
    {
        Task<byte[]> ReadAsync(long position, int count);

        Task<int> ReadAsync(long position, byte[] buffer, int offset, int count);

        Task WriteAsync(long position, byte[] buffer, int offset, int count);

        Task<byte[]> ReadBlockAsync(uint blockId);

        Task<int> ReadBlockAsync(uint blockId, byte[] buffer);

        Task WriteBlockAsync(uint blockId, byte[] bytes, int offset);

        Task FlushAsync();

        byte[] ReadBlock(uint blockId);

        void SetLength(long length);

        long Length { get; }
    }
}
