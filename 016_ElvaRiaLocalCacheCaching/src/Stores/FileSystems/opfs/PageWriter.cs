/*
 * Holds byte snapshots of modified pages in memory until they are written to the block store, and
 * serves reads of pending data before it reaches storage. SetDirty records a snapshot under a
 * semaphore and, when a positive buffer size was given, tracks the pending size and writes
 * everything once that limit is exceeded. WriteDirty writes each pending page, flushes the store
 * only when buffering, then empties the pending set. Dispose writes whatever is still pending
 * before releasing the semaphore.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    public class PageWriter : IDisposable
    {
        /// <summary>
        /// One snapshot per page id; marking the same page dirty again replaces its earlier
        /// snapshot.
        /// </summary>
        private readonly Dictionary<uint, PageData> _dirtyData = new Dictionary<uint, PageData>();
        /// <summary>
        /// Guards _dirtyData and CurrentBufferSize; it is taken synchronously in SetDirty and
        /// TryReadDirtyData and asynchronously in WriteDirtyInternal.
        /// </summary>
        private readonly SemaphoreSlim _lock = new SemaphoreSlim(1, 1);
        private readonly IBlockStore _blockStore;
        private readonly long _bufferSize;
        private readonly bool _useBuffer;

        public long CurrentBufferSize { get; private set; }
        private bool _disposed;

        public PageWriter(IBlockStore blockStore)
            : this(blockStore, 0)
        {
        }

        public PageWriter(IBlockStore blockStore, long bufferSize)
        {
            _blockStore = blockStore;
            _bufferSize = bufferSize;
            // With a size of zero or less, CurrentBufferSize stays 0 and SetDirty never writes, so
            // pages stay pending until WriteDirty or Dispose.
            if (bufferSize > 0)
            {
                _useBuffer = true;
            }
        }

        public void SetDirty(IOpfsPage page)
        {
            CheckDisposed();
            // The page bytes are captured here, before the lock, so later changes to the page are
            // not stored until SetDirty is called again.
            var pageData = new PageData(page);

            _lock.Wait();

            try
            {
                int bufferSizeChange = page.PageSize;
                if (_dirtyData.TryGetValue(page.PageId, out var existing))
                {
                    _dirtyData[page.PageId] = pageData;
                    // A replacement adds only the size difference; re-dirtying a 4096-byte page
                    // with a 4096-byte snapshot adds 0.
                    bufferSizeChange = pageData.Length - existing.Length;
                }
                else
                {
                    _dirtyData.Add(page.PageId, pageData);
                }

                if (_useBuffer)
                {
                    CurrentBufferSize += bufferSizeChange;
                }
            }
            finally
            {
                _lock.Release();
            }

            if (!_useBuffer) return;

            // Example: with a limit of 8192 and 4096-byte pages, the second distinct page reaches
            // exactly 8192 and does not write; the third makes 12288 and triggers the write.
            if (CurrentBufferSize > _bufferSize)
            {
                // SetDirty blocks until all pending pages are written and the store is flushed.
                Task.Run(WriteDirty).GetAwaiter().GetResult();
            }
        }

        public bool TryReadDirtyData(uint pageId, Type pageType, byte[] buffer, int count)
        {
            CheckDisposed();

            _lock.Wait();
            try
            {
                if (!_dirtyData.TryGetValue(pageId, out var pageData))
                {
                    return false;
                }

                if (pageData.PageType != pageType)
                {
                    return false;
                }

                // Copies only the first count bytes; count beyond the snapshot or the buffer makes
                // BlockCopy throw.
                Buffer.BlockCopy(pageData.Bytes, 0, buffer, 0, count);
                return true;
            }
            finally
            {
                _lock.Release();
            }
        }

        public Task WriteDirty()
        {
            CheckDisposed();
            return WriteDirtyInternal();
        }

        private async Task WriteDirtyInternal()
        {
            await _lock.WaitAsync().ConfigureAwait(false);
            try
            {
                // Writes run one at a time while the lock is held; if one throws, Clear is
                // skipped, so every pending page stays queued for the next attempt.
                foreach (var data in _dirtyData.Values)
                {
                    await WritePage(data, _blockStore).ConfigureAwait(false);
                }

                if (_useBuffer)
                {
                    await _blockStore.FlushAsync().ConfigureAwait(false);
                }

                _dirtyData.Clear();
                CurrentBufferSize = 0;
            }
            finally
            {
                _lock.Release();
            }
        }

        public static Task WritePage(IOpfsPage page, IBlockStore store)
        {
            return WritePage(new PageData(page), store);
        }

        private static Task WritePage(PageData page, IBlockStore store)
        {
            // The data header is written at byte offset 0 with its fixed header size rather than
            // by block id.
            if (page.PageType == typeof(OpfsDataHeader))
            {
                return store.WriteAsync(0, page.Bytes, 0, Constants.DataHeaderPageSize);
            }

            return store.WriteBlockAsync(page.PageId, page.Bytes, 0);
        }

        private void CheckDisposed()
        {
            if (_disposed)
            {
                throw new ObjectDisposedException(nameof(PageWriter));
            }
        }

        public void Dispose()
        {
            // Set first so later public calls throw; WriteDirtyInternal skips CheckDisposed, so
            // pending pages are still written.
            _disposed = true;
            WriteDirtyInternal().GetAwaiter().GetResult();
            _lock.Dispose();
        }

        /// <summary>
        /// Immutable snapshot of a page; Length comes from PageSize, not from the byte array
        /// length.
        /// </summary>
        public class PageData
        {
            public uint PageId { get; }
            public Type PageType { get; }
            public byte[] Bytes { get; }
            public int Length { get; }


            public PageData(IOpfsPage page)
            {
                PageId = page.PageId;
                PageType = page.GetType();
                Bytes = page.GetBytes();
                Length = page.PageSize;
            }
        }
    }
}
