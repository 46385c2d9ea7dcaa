using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Threading;
using FileNotFoundException = ElvaRia.LocalCache.Caching.Exceptions.FileNotFoundException;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    /// <summary>
    /// An open opfs file, shared by everyone who opened it; each FileOpen is paired with one Dispose.
    /// Its blocks (numbered from 1) are data blocks in file order, with the extent pages that the
    /// header chains in between them; changed data and extent pages wait in its page writer.
    /// </summary>
    internal class OpfsFile : IFileSystemFile
    {
        private const int WriteBufferBlocks = 64;

        private readonly Opfs _fs;
        private readonly OpfsDataHeader _header;
        private readonly List<OpfsExtentPage> _extentPages;
        private readonly Dictionary<uint, uint> _blockMap;
        private readonly List<uint> _dataBlocks;
        private readonly HashSet<IOpfsPage> _dirtyPages = new HashSet<IOpfsPage>();
        private readonly PageWriter _pageWriter;
        private readonly FileClosedDelegate<OpfsFile> _onClosed;
        private readonly AsyncLock _lock = new AsyncLock();

        internal int RefCount { get; set; }
        internal bool DeleteOnClose { get; set; }
        private bool _deleted;

        public uint FileId => _header.FileId;
        public long Length => _header.Length;
        public int BlockSize { get; }

        /// <summary>
        /// Every data-store block the file holds (data and extent pages).
        /// </summary>
        internal IEnumerable<uint> Blocks => _blockMap.Values;

        private IExtentPage LastExtentPage => _extentPages.Count == 0 ? _header : _extentPages[_extentPages.Count - 1];

        private OpfsFile(Opfs fs, OpfsDataHeader header, List<OpfsExtentPage> extentPages, Dictionary<uint, uint> blockMap,
            List<uint> dataBlocks, FileClosedDelegate<OpfsFile> onClosed)
        {
            _fs = fs;
            _header = header;
            _extentPages = extentPages;
            _blockMap = blockMap;
            _dataBlocks = dataBlocks;
            _onClosed = onClosed;
            BlockSize = fs.BlockSize;
            _pageWriter = new PageWriter(new FileBlockStore(this), (long)WriteBufferBlocks * BlockSize);
        }

        /// <summary>
        /// Reads the extent page chain: each page's own block is mapped by an extent of a page before it.
        /// </summary>
        internal static async Task<OpfsFile> Load(Opfs fs, OpfsDataHeader header, FileClosedDelegate<OpfsFile> onClosed)
        {
            var blockMap = new Dictionary<uint, uint>();
            var extentPages = new List<OpfsExtentPage>();
            var extentPageBlocks = new HashSet<uint>();
            AddToMap(blockMap, header.Extents);

            var next = header.Right;
            while (!next.IsEmpty)
            {
                if (!blockMap.TryGetValue(next.PageId, out var block))
                    throw new OpfsException($"Extent page {next.PageId} of file {header.FileId} is not mapped");
                var page = OpfsExtentPage.Create(await fs.DataStore.ReadBlockAsync(block).ConfigureAwait(false), fs.BlockSize);
                extentPages.Add(page);
                extentPageBlocks.Add(next.PageId);
                AddToMap(blockMap, page.Extents);
                next = page.Right;
            }

            var dataBlocks = new List<uint>();
            for (var objectBlock = 1u; objectBlock <= header.TotalDataBlocks; objectBlock++)
            {
                if (extentPageBlocks.Contains(objectBlock)) continue;
                if (!blockMap.ContainsKey(objectBlock)) break;
                dataBlocks.Add(objectBlock);
            }

            return new OpfsFile(fs, header, extentPages, blockMap, dataBlocks, onClosed);
        }

        private static void AddToMap(Dictionary<uint, uint> blockMap, IEnumerable<OpfsExtent> extents)
        {
            foreach (var extent in extents)
            {
                for (var i = 0u; i < extent.BlockCount; i++)
                {
                    blockMap[extent.StartObjectBlockIndex + i] = extent.StartBlock + i;
                }
            }
        }

        public async Task WriteAsync(long position, byte[] buffer, int offset, int count)
        {
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                CheckDeleted();
                while (count > 0)
                {
                    var index = (int)(position / BlockSize);
                    var blockOffset = (int)(position % BlockSize);
                    var chunk = Math.Min(count, BlockSize - blockOffset);

                    while (_dataBlocks.Count <= index)
                    {
                        await AddDataBlock().ConfigureAwait(false);
                    }

                    var objectBlock = _dataBlocks[index];
                    OpfsDataPage page;
                    if (chunk == BlockSize)
                    {
                        page = OpfsDataPage.Create(objectBlock, 0, buffer, offset, BlockSize, BlockSize);
                    }
                    else
                    {
                        // A part of a block: the rest of the block keeps what it holds.
                        var bytes = await ReadBlock(objectBlock).ConfigureAwait(false);
                        Buffer.BlockCopy(buffer, offset, bytes, blockOffset, chunk);
                        page = OpfsDataPage.Create(objectBlock, 0, bytes, 0, BlockSize, BlockSize);
                    }

                    _pageWriter.SetDirty(page);
                    position += chunk;
                    offset += chunk;
                    count -= chunk;
                    if (position > _header.Length)
                    {
                        _header.Length = position;
                    }
                }
            }
        }

        public async Task<int> ReadAsync(long position, byte[] buffer, int offset, int count)
        {
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                CheckDeleted();
                if (position >= _header.Length) return 0;
                count = (int)Math.Min(count, _header.Length - position);

                var total = 0;
                while (count > 0)
                {
                    var index = (int)(position / BlockSize);
                    var blockOffset = (int)(position % BlockSize);
                    var chunk = Math.Min(count, BlockSize - blockOffset);
                    var bytes = await ReadBlock(_dataBlocks[index]).ConfigureAwait(false);
                    Buffer.BlockCopy(bytes, blockOffset, buffer, offset, chunk);
                    position += chunk;
                    offset += chunk;
                    count -= chunk;
                    total += chunk;
                }

                return total;
            }
        }

        public void Dispose()
        {
            _onClosed?.Invoke(this);
        }

        /// <summary>
        /// Writes the waiting pages and the header.
        /// </summary>
        internal async Task FlushAsync()
        {
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (_deleted) return;
                _pageWriter.SetDirty(_header);
                foreach (var page in _dirtyPages)
                {
                    _pageWriter.SetDirty(page);
                }

                _dirtyPages.Clear();
                await _pageWriter.WriteDirty().ConfigureAwait(false);
            }
        }

        /// <summary>
        /// After this the file's handles fail and its waiting pages are dropped; returns its blocks to free.
        /// </summary>
        internal async Task<IEnumerable<uint>> MarkDeleted()
        {
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                _deleted = true;
                return Blocks.ToList();
            }
        }

        private void CheckDeleted()
        {
            if (_deleted) throw new FileNotFoundException($"File {FileId} has been deleted");
        }

        /// <summary>
        /// A block's bytes: its waiting page if it has one, else the data store's.
        /// </summary>
        private async Task<byte[]> ReadBlock(uint objectBlock)
        {
            var bytes = new byte[BlockSize];
            if (!_pageWriter.TryReadDirtyData(objectBlock, typeof(OpfsDataPage), bytes, BlockSize))
            {
                await _fs.DataStore.ReadBlockAsync(_blockMap[objectBlock], bytes).ConfigureAwait(false);
            }

            return bytes;
        }

        /// <summary>
        /// Appends a data block, continuing the last extent when the next data block is free. A full
        /// header or extent page first chains a new extent page, whose own block is mapped in the page
        /// before it (the header keeps its last slot for that, an extent page its spare slots).
        /// </summary>
        private async Task AddDataBlock()
        {
            var last = LastExtentPage;
            var lastBlock = _dataBlocks.Count > 0 ? _blockMap[_dataBlocks[_dataBlocks.Count - 1]] + 1 : (uint?)null;
            if (last is OpfsDataHeader ? _header.Extents.Count >= OpfsDataHeader.MaxExtents - 1 : last.IsFull)
            {
                var pageBlock = (await _fs.AllocateBlocks(1, lastBlock).ConfigureAwait(false))[0];
                var page = _header.CreateNextPage(BlockSize);
                _blockMap[page.PageId] = pageBlock;
                AddExtent(last, page.PageId, pageBlock, true);
                last.SetRightPage(page);
                page.SetLeftPage(last);
                _extentPages.Add(page);
                _dirtyPages.Add(page);
                last = page;
                lastBlock = pageBlock + 1;
            }

            var block = (await _fs.AllocateBlocks(1, lastBlock).ConfigureAwait(false))[0];
            var objectBlock = _header.GetNextDataBlock();
            _blockMap[objectBlock] = block;
            _dataBlocks.Add(objectBlock);
            AddExtent(last, objectBlock, block, false);

            // A reused block still holds an evicted file's bytes: it starts as zeros.
            _pageWriter.SetDirty(OpfsDataPage.Create(objectBlock, 0, new byte[BlockSize], 0, BlockSize, BlockSize));
        }

        private void AddExtent(IExtentPage page, uint objectBlock, uint block, bool spareSlot)
        {
            _dirtyPages.Add(page);
            var extent = page.Extents.LastOrDefault();
            if (extent != null && extent.EndObjectBlockIndex + 1 == objectBlock && extent.EndBlock + 1 == block)
            {
                extent.BlockCount++;
                return;
            }

            _header.TotalExtentCount++;
            if (spareSlot && page.IsFull)
            {
                page.Extents.Add(new OpfsExtent {StartBlock = block, BlockCount = 1, StartObjectBlockIndex = objectBlock, Page = page});
                return;
            }

            page.CreateExtent(objectBlock, block);
        }

        /// <summary>
        /// The file's blocks as its page writer sees them: the header at 0, the numbered blocks
        /// through the file's extents.
        /// </summary>
        private class FileBlockStore : IBlockStore
        {
            private readonly OpfsFile _file;

            public FileBlockStore(OpfsFile file)
            {
                _file = file;
            }

            public long Length => _file.Length;

            public Task<byte[]> ReadAsync(long position, int count) => throw new NotSupportedException();

            public Task<int> ReadAsync(long position, byte[] buffer, int offset, int count) => throw new NotSupportedException();

            public Task WriteAsync(long position, byte[] buffer, int offset, int count)
            {
                if (position != 0 || count != Constants.DataHeaderPageSize)
                    throw new NotSupportedException("Only the header is written by position");
                return _file._fs.WriteHeader(_file.FileId, buffer);
            }

            public Task<byte[]> ReadBlockAsync(uint blockId) => _file._fs.DataStore.ReadBlockAsync(_file._blockMap[blockId]);

            public Task<int> ReadBlockAsync(uint blockId, byte[] buffer) => _file._fs.DataStore.ReadBlockAsync(_file._blockMap[blockId], buffer);

            public Task WriteBlockAsync(uint blockId, byte[] bytes, int offset) => _file._fs.DataStore.WriteBlockAsync(_file._blockMap[blockId], bytes, offset);

            public Task FlushAsync() => _file._fs.DataStore.FlushAsync();

            public byte[] ReadBlock(uint blockId) => _file._fs.DataStore.ReadBlock(_file._blockMap[blockId]);

            public void SetLength(long length) => throw new NotSupportedException();
        }
    }
}
