using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;
using ElvaRia.LocalCache.Caching.Threading;
using Microsoft.Extensions.Logging;
using FileNotFoundException = ElvaRia.LocalCache.Caching.Exceptions.FileNotFoundException;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    /// <summary>
    /// The opfs file system: a repository is three container files in its folder.
    /// opfs.idx holds 4096-byte pages: the root (OpfsHeader) at block 0, then the bitmap pages (one bit
    /// per data block, set when allocated) and the index-file pages (one slot per file id) at the blocks
    /// the root's counters hand out. opfs.hdr holds the data header of file id n at n * 4096. opfs.dat
    /// holds the data blocks (the repository's block size); a file's header numbers its blocks from 1
    /// (data blocks and extent pages alike) and maps them to data blocks through its extents.
    /// </summary>
    public class Opfs : IFileSystem
    {
        public const string Name = "opfs";
        internal const string IndexFileName = "opfs.idx";
        internal const string HeaderFileName = "opfs.hdr";
        internal const string DataFileName = "opfs.dat";
        private const int IndexPageSize = Constants.RootPageSize;
        private const int MinBlockSize = 512;

        private readonly BlockStore _indexStore;
        private readonly BlockStore _headerStore;
        private readonly PageReader _pageReader;
        private readonly PageWriter _pageWriter;
        private readonly OpfsHeader _root;
        private readonly List<uint> _bitmapPages = new List<uint>();
        private readonly List<uint> _indexPages = new List<uint>();
        private readonly ConcurrentDictionary<uint, OpfsFile> _openFiles = new ConcurrentDictionary<uint, OpfsFile>();
        private readonly AsyncLock _lock = new AsyncLock();
        private readonly ILogger _logger;
        private uint _allocationHint;
        private bool _disposed;

        internal BlockStore DataStore { get; }
        public string MountPath { get; }
        public string TypeName => Name;
        public int BlockSize => _root.DataBlockSize;

        private static uint BitsPerPage => (uint)OpfsBitmapPage.BitCount;
        private static uint FilesPerPage => (uint)OpfsIndexFilePage.GetMaxFilesPerPage(IndexPageSize);
        private uint TotalBlocks => (uint)Math.Min(_root.MaxSize / (ulong)BlockSize, uint.MaxValue);

        private Opfs(string path, ILoggerFactory loggerFactory)
        {
            MountPath = path;
            _logger = loggerFactory.CreateLogger<Opfs>();
            _indexStore = new BlockStore(System.IO.Path.Combine(path, IndexFileName), IndexPageSize, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
            _pageReader = new PageReader(_indexStore);
            _pageWriter = new PageWriter(_indexStore);
            _root = _pageReader.GetPage(0, (type, bytes) => OpfsHeader.Create(bytes));
            _headerStore = new BlockStore(System.IO.Path.Combine(path, HeaderFileName), Constants.DataHeaderPageSize, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
            DataStore = new BlockStore(System.IO.Path.Combine(path, DataFileName), BlockSize, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);

            var next = _root.BitmapPageStart;
            for (var i = 0; i < _root.BitmapPageCount; i++)
            {
                _bitmapPages.Add(next.PageId);
                next = GetBitmapPage(i).Right;
            }

            next = _root.FilePageStart;
            for (var i = 0; i < _root.FilePageCount; i++)
            {
                _indexPages.Add(next.PageId);
                next = GetIndexPage(i).Right;
            }
        }

        #region Factory functions (registered with the file system factory under "opfs")

        public static Task Create(CreateOptions options, ILoggerFactory loggerFactory)
        {
            if (!Directory.Exists(options.Path))
                throw new FileSystemCreationException("Directory does not exist");
            if (options.BlockSize < MinBlockSize || options.BlockSize % MinBlockSize != 0)
                throw new FileSystemCreationException($"Block size must be a multiple of {MinBlockSize}");
            if (options.MaxSize < (ulong)options.BlockSize)
                throw new FileSystemCreationException("Max size is smaller than one block");
            if (File.Exists(System.IO.Path.Combine(options.Path, IndexFileName)))
                throw new FileSystemCreationException("The folder already holds an opfs repository");

            return CreateInternal(options);
        }

        private static async Task CreateInternal(CreateOptions options)
        {
            var root = OpfsHeader.CreateNew(options.MaxSize, options.BlockSize);
            using (var indexStore = new BlockStore(System.IO.Path.Combine(options.Path, IndexFileName), IndexPageSize, FileMode.CreateNew))
            {
                await PageWriter.WritePage(root, indexStore).ConfigureAwait(false);
                await PageWriter.WritePage(new OpfsBitmapPage(0, root.FirstBitmapPage), indexStore).ConfigureAwait(false);
                await PageWriter.WritePage(new OpfsIndexFilePage(0, root.FirstFilePage, IndexPageSize), indexStore).ConfigureAwait(false);
                await indexStore.FlushAsync().ConfigureAwait(false);
            }

            File.Create(System.IO.Path.Combine(options.Path, HeaderFileName)).Dispose();
            File.Create(System.IO.Path.Combine(options.Path, DataFileName)).Dispose();
        }

        public static async Task<IFileSystem> Mount(string path, ILoggerFactory loggerFactory)
        {
            if (!File.Exists(System.IO.Path.Combine(path, IndexFileName)))
                throw new OpfsException("No opfs repository at " + path);

            var fs = new Opfs(path, loggerFactory);
            using (await fs._lock.LockAsync().ConfigureAwait(false))
            {
                await fs.EnsureBitmapPages().ConfigureAwait(false);
                await fs._pageWriter.WriteDirty().ConfigureAwait(false);
            }

            return fs;
        }

        public static Task Destroy(string path, ILoggerFactory loggerFactory)
        {
            foreach (var name in new[] {IndexFileName, HeaderFileName, DataFileName})
            {
                var file = System.IO.Path.Combine(path, name);
                if (File.Exists(file)) File.Delete(file);
            }

            return Task.CompletedTask;
        }

        #endregion

        public async Task<uint> FileCreate()
        {
            CheckDisposed();
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                OpfsIndexFilePage page = null;
                uint? fileId = null;
                for (var i = 0; i < _indexPages.Count && fileId == null; i++)
                {
                    page = GetIndexPage(i);
                    if (page.IsFull) continue;
                    for (var id = (uint)i * FilesPerPage; id < (i + 1) * FilesPerPage; id++)
                    {
                        // An id whose file was deleted while open stays taken until it is closed.
                        if (!page.HasFile(id) && !_openFiles.ContainsKey(id))
                        {
                            fileId = id;
                            break;
                        }
                    }
                }

                if (fileId == null)
                {
                    if (_root.FilePageCount == ushort.MaxValue)
                        throw new FileSystemFullException("No free file ids");
                    page = await AddIndexPage().ConfigureAwait(false);
                    fileId = page.Index * FilesPerPage;
                }

                page.CreateFile(fileId.Value);
                _pageWriter.SetDirty(page);
                _root.ObjectCount++;
                _pageWriter.SetDirty(_root);
                await WriteHeader(new OpfsDataHeader(fileId.Value)).ConfigureAwait(false);
                await _pageWriter.WriteDirty().ConfigureAwait(false);
                return fileId.Value;
            }
        }

        public async Task<IFileSystemFile> FileOpen(uint fileId, CancellationToken cancellationToken)
        {
            CheckDisposed();
            cancellationToken.ThrowIfCancellationRequested();
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (_openFiles.TryGetValue(fileId, out var file))
                {
                    if (file.DeleteOnClose)
                        throw new FileNotFoundException($"File {fileId} not found");
                    file.RefCount++;
                    return file;
                }

                if (!Exists(fileId))
                    throw new FileNotFoundException($"File {fileId} not found");

                file = await OpfsFile.Load(this, await ReadHeader(fileId).ConfigureAwait(false), OnFileClosed).ConfigureAwait(false);
                file.RefCount = 1;
                _openFiles[fileId] = file;
                return file;
            }
        }

        /// <summary>
        /// An open file is deleted at once when forced (its handles then fail), else when it is closed;
        /// its id is gone from the index straight away in both cases.
        /// </summary>
        public async Task FileDelete(uint fileId, bool force = false)
        {
            CheckDisposed();
            OpfsFile openFile;
            IEnumerable<uint> blocks = null;
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (!Exists(fileId))
                    throw new FileNotFoundException($"File {fileId} not found");

                if (_openFiles.TryGetValue(fileId, out openFile))
                {
                    if (!force)
                    {
                        openFile.DeleteOnClose = true;
                    }
                    else
                    {
                        _openFiles.TryRemove(fileId, out _);
                    }
                }
                else
                {
                    blocks = (await OpfsFile.Load(this, await ReadHeader(fileId).ConfigureAwait(false), null).ConfigureAwait(false)).Blocks.ToList();
                }

                var page = GetIndexPage((int)(fileId / FilesPerPage));
                page.ClearFile(fileId);
                _pageWriter.SetDirty(page);
                _root.ObjectCount--;
                _pageWriter.SetDirty(_root);
                await _pageWriter.WriteDirty().ConfigureAwait(false);
            }

            if (openFile != null)
            {
                if (!force) return;
                blocks = await openFile.MarkDeleted().ConfigureAwait(false);
            }

            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                FreeBlocks(blocks);
                await _pageWriter.WriteDirty().ConfigureAwait(false);
            }
        }

        public bool FileIsOpen(uint fileId)
        {
            return _openFiles.ContainsKey(fileId);
        }

        public async Task<bool> FileExists(uint fileId)
        {
            CheckDisposed();
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                return Exists(fileId);
            }
        }

        public async Task Grow(ulong maxSize)
        {
            CheckDisposed();
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (maxSize < _root.MaxSize)
                    throw new FileSystemException("A repository cannot shrink");

                _root.MaxSize = maxSize;
                _pageWriter.SetDirty(_root);
                await EnsureBitmapPages().ConfigureAwait(false);
                await _pageWriter.WriteDirty().ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Free bytes are what is left of the whole blocks that fit in MaxSize.
        /// </summary>
        public FileSystemStats GetStats()
        {
            var capacity = TotalBlocks * BlockSize;
            return new FileSystemStats
            {
                BytesUsed = (long)_root.UsedBytes,
                BytesFree = Math.Max(0, capacity - (long)_root.UsedBytes),
                ObjectCount = _root.ObjectCount,
                MaxSize = _root.MaxSize
            };
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;

            var openFiles = _openFiles.Values.ToList();
            _openFiles.Clear();

            foreach (var file in openFiles)
            {
                try
                {
                    file.FlushAsync().GetAwaiter().GetResult();
                }
                catch (Exception e)
                {
                    _logger.LogError(e, "Failed to flush file {FileId} while unmounting", file.FileId);
                }
            }

            _pageWriter.Dispose();
            _indexStore.Dispose();
            _headerStore.Dispose();
            DataStore.Dispose();
        }

        #region Internals used by OpfsFile

        /// <summary>
        /// Marks count free blocks as used, taking preferred (the block after a file's last one) first
        /// when it is free so files stay in few extents. Nothing is taken when not all fit.
        /// </summary>
        internal async Task<uint[]> AllocateBlocks(int count, uint? preferred)
        {
            CheckDisposed();
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                var total = TotalBlocks;
                var blocks = new List<uint>(count);
                for (var i = 0; i < count; i++)
                {
                    uint? block = null;
                    if (preferred != null && preferred.Value + i < total && !IsUsed(preferred.Value + (uint)i))
                        block = preferred.Value + (uint)i;
                    block = block ?? FindFree(_allocationHint, total) ?? FindFree(0, Math.Min(_allocationHint, total));
                    if (block == null)
                    {
                        foreach (var taken in blocks) SetUsed(taken, false);
                        throw new FileSystemFullException("No free blocks");
                    }

                    SetUsed(block.Value, true);
                    blocks.Add(block.Value);
                }

                _allocationHint = blocks.Last() + 1;
                _root.UpdateUsedBytes((long)count * BlockSize);
                _pageWriter.SetDirty(_root);
                return blocks.ToArray();
            }
        }

        internal Task WriteHeader(OpfsDataHeader header)
        {
            return WriteHeader(header.FileId, header.GetBytes());
        }

        internal Task WriteHeader(uint fileId, byte[] bytes)
        {
            return _headerStore.WriteAsync((long)fileId * Constants.DataHeaderPageSize, bytes, 0, Constants.DataHeaderPageSize);
        }

        #endregion

        #region Private Methods

        private async Task<OpfsDataHeader> ReadHeader(uint fileId)
        {
            var header = OpfsDataHeader.Create(await _headerStore.ReadAsync((long)fileId * Constants.DataHeaderPageSize, Constants.DataHeaderPageSize).ConfigureAwait(false));
            if (header.FileId != fileId)
                throw new OpfsException($"Header of file {fileId} names file {header.FileId}");
            return header;
        }

        /// <summary>
        /// The last handle of a file was disposed: its pages are written (or its blocks freed when it
        /// was deleted meanwhile). A file opened again while it was being flushed stays open.
        /// </summary>
        private void OnFileClosed(OpfsFile file)
        {
            OnFileClosedAsync(file).GetAwaiter().GetResult();
        }

        private async Task OnFileClosedAsync(OpfsFile file)
        {
            if (_disposed) return;
            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (!_openFiles.TryGetValue(file.FileId, out var current) || current != file)
                    return;
                if (--file.RefCount > 0)
                    return;
            }

            // A file deleted while open cannot be opened again, so nothing else holds it now.
            IEnumerable<uint> blocks = null;
            if (file.DeleteOnClose)
                blocks = await file.MarkDeleted().ConfigureAwait(false);
            else
                await file.FlushAsync().ConfigureAwait(false);

            using (await _lock.LockAsync().ConfigureAwait(false))
            {
                if (file.RefCount > 0)
                    return;
                _openFiles.TryRemove(file.FileId, out _);

                if (file.DeleteOnClose)
                {
                    FreeBlocks(blocks ?? await file.MarkDeleted().ConfigureAwait(false));
                }
                else
                {
                    var page = GetIndexPage((int)(file.FileId / FilesPerPage));
                    page.GetFile(file.FileId).Size = file.Length;
                    _pageWriter.SetDirty(page);
                }

                await _pageWriter.WriteDirty().ConfigureAwait(false);
            }
        }

        private bool Exists(uint fileId)
        {
            var pageIndex = fileId / FilesPerPage;
            return pageIndex < _indexPages.Count && GetIndexPage((int)pageIndex).HasFile(fileId);
        }

        private OpfsBitmapPage GetBitmapPage(int index)
        {
            return _pageReader.GetPage(_bitmapPages[index], (type, bytes) => OpfsBitmapPage.Create(bytes));
        }

        private OpfsIndexFilePage GetIndexPage(int index)
        {
            return _pageReader.GetPage(_indexPages[index], (type, bytes) => OpfsIndexFilePage.Create(bytes, IndexPageSize));
        }

        /// <summary>
        /// Adds bitmap pages until they cover every block that fits in MaxSize.
        /// </summary>
        private async Task EnsureBitmapPages()
        {
            while ((ulong)_bitmapPages.Count * BitsPerPage < TotalBlocks)
            {
                var last = GetBitmapPage(_bitmapPages.Count - 1);
                var block = _root.GetNextBitmapBlock();
                var page = new OpfsBitmapPage((ushort)(_root.BitmapPageCount - 1), block);
                page.SetLeftPage(last);
                last.SetRightPage(page);
                // Written at once, so the page reader reads it from the store from now on.
                await PageWriter.WritePage(page, _indexStore).ConfigureAwait(false);
                _pageWriter.SetDirty(last);
                _pageWriter.SetDirty(_root);
                _bitmapPages.Add(block);
            }
        }

        private async Task<OpfsIndexFilePage> AddIndexPage()
        {
            var last = GetIndexPage(_indexPages.Count - 1);
            var block = _root.GetNextFileBlock();
            var page = new OpfsIndexFilePage((ushort)(_root.FilePageCount - 1), block, IndexPageSize);
            page.SetLeftPage(last);
            last.SetRightPage(page);
            await PageWriter.WritePage(page, _indexStore).ConfigureAwait(false);
            _pageWriter.SetDirty(last);
            _pageWriter.SetDirty(_root);
            _indexPages.Add(block);
            return GetIndexPage(_indexPages.Count - 1);
        }

        private bool IsUsed(uint block)
        {
            return GetBitmapPage((int)(block / BitsPerPage)).Bitmap.Get((int)(block % BitsPerPage));
        }

        private void SetUsed(uint block, bool used)
        {
            var page = GetBitmapPage((int)(block / BitsPerPage));
            page.Bitmap.Set((int)(block % BitsPerPage), used);
            _pageWriter.SetDirty(page);
        }

        private uint? FindFree(uint from, uint to)
        {
            var block = from;
            while (block < to)
            {
                var pageIndex = block / BitsPerPage;
                var end = (int)Math.Min(BitsPerPage, to - pageIndex * BitsPerPage);
                var bit = GetBitmapPage((int)pageIndex).Bitmap.FindFirstClear((int)(block % BitsPerPage), end);
                if (bit >= 0) return pageIndex * BitsPerPage + (uint)bit;
                block = (pageIndex + 1) * BitsPerPage;
            }

            return null;
        }

        private void FreeBlocks(IEnumerable<uint> blocks)
        {
            var count = 0;
            foreach (var block in blocks)
            {
                SetUsed(block, false);
                count++;
            }

            _root.UpdateUsedBytes(-(long)count * BlockSize);
            _pageWriter.SetDirty(_root);
        }

        private void CheckDisposed()
        {
            if (_disposed) throw new ObjectDisposedException(nameof(Opfs));
        }

        #endregion
    }
}
