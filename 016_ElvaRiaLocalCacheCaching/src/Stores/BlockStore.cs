/*
 * Stores fixed-size blocks in one file, placing block n at n times the block size plus a fixed
 * offset. All reads, writes, flushes and length changes share one FileStream, and a single
 * semaphore serializes them because each call seeks and then reads or writes from the shared
 * stream position. The public constructors chain to the private one, so the parent folder exists
 * before the stream is opened. Block methods turn a block id into a byte position and pass it to
 * the position-based read and write methods.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Caching.Stores
{
	public class BlockStore : IBlockStore, IDisposable
	{
		private readonly string _fileName;
		private readonly int _blockSize;
		private readonly long _blockOffset;
		private readonly FileStream _stream;
		private readonly SemaphoreSlim _streamLock = new SemaphoreSlim(1, 1);

        public long Length => _stream.Length;

        private BlockStore(string fileName, int blockSize, long blockOffset)
        {
	        _fileName = fileName;
	        _blockSize = blockSize;
	        _blockOffset = blockOffset;
	        
	        // Runs before either public constructor opens the FileStream, so a file in a missing
	        // folder can still be created.
	        CreateDirectory();
        }
		
		public BlockStore(string fileName, int blockSize, FileMode fileMode, long blockOffset = 0): this(fileName, blockSize, blockOffset)
		{
			_stream = new FileStream(_fileName, fileMode);
		}

		public BlockStore(string fileName, int blockSize, FileMode fileMode, FileAccess fileAccess, FileShare fileShare, long blockOffset = 0) : this(fileName, blockSize, blockOffset)
		{
			_stream = new FileStream(_fileName, fileMode, fileAccess, fileShare);
		}

		private void CreateDirectory()
		{
			var folder = Path.GetDirectoryName(_fileName);
			
			if (!Directory.Exists(folder))
			{
				Directory.CreateDirectory(folder);
			}
		}

		public async Task<byte[]> ReadBlockAsync(uint blockId)
		{
			var bytes = new byte[_blockSize];
			await ReadBlockAsync(blockId, bytes).ConfigureAwait(false);
			return bytes;
		}

		public Task<int> ReadBlockAsync(uint blockId, byte[] buffer)
		{
            var position = GetBlockPosition(blockId);
            // Always asks for a full block, so the buffer must hold at least _blockSize bytes.
            return ReadAsync(position, buffer, 0, _blockSize);
        }

        public Task WriteBlockAsync(uint blockId, byte[] bytes, int offset)
		{
			var position = GetBlockPosition(blockId);
			// Writes the bytes from bytes[offset] up to _blockSize, starting at the block's start
			// position: with blockSize 4096 and offset 96, 4000 bytes are written at the block's
			// start.
			return WriteAsync(position, bytes, offset, _blockSize - offset);
		}

		public async Task FlushAsync()
		{
			await _streamLock.WaitAsync().ConfigureAwait(false);
			try
			{
				await _stream.FlushAsync().ConfigureAwait(false);
			}
			finally
			{
				_streamLock.Release();
			}
		}

		public byte[] ReadBlock(uint blockId)
		{
			var position = GetBlockPosition(blockId);
			var bytes = new byte[_blockSize];
			Read(position, bytes, 0, bytes.Length);
			return bytes;
		}

		public async Task<byte[]> ReadAsync(long position, int count)
		{
			var bytes = new byte[count];
			await ReadAsync(position, bytes, 0, count).ConfigureAwait(false);
			return bytes;
		}

		public async Task<int> ReadAsync(long position, byte[] buffer, int offset, int count)
		{
			await _streamLock.WaitAsync().ConfigureAwait(false);
			try
			{
				// Skips the seek when the stream is already there, as in back-to-back sequential
				// reads.
				if (_stream.Position != position)
				{
					_stream.Seek(position, SeekOrigin.Begin);
				}

				var read = 0;
				var totalRead = 0;

				// don't count "end of stream"
				while ((read = await _stream.ReadAsync(buffer, offset + totalRead, count - totalRead).ConfigureAwait(false)) > 0)
				{
					totalRead += read;
				}
				
				return totalRead;
			}
			finally
			{
				_streamLock.Release();
			}
		}

        public void Read(long position, byte[] buffer, int offset, int count)
        {
			_streamLock.Wait();
			try
			{
				// Unlike ReadAsync, this always seeks. It also returns no byte count, so a short
				// read at the end of the file leaves the rest of the buffer untouched.
				_stream.Seek(position, SeekOrigin.Begin);
				
				var read = 0;
				var totalRead = 0;

				// don't count "end of stream"
				while ((read = _stream.Read(buffer, offset + totalRead, count - totalRead)) > 0)
				{
					totalRead += read;
				}
			}
			finally
			{
				_streamLock.Release();
			}
		}

		public async Task WriteAsync(long position, byte[] buffer, int offset, int count)
		{
			await _streamLock.WaitAsync().ConfigureAwait(false);
			try
			{
				if (_stream.Position != position)
				{
					_stream.Seek(position, SeekOrigin.Begin);
				}

				await _stream.WriteAsync(buffer, offset, count).ConfigureAwait(false);
			}
			finally
			{
				_streamLock.Release();
			}
		}

		public void SetLength(long length)
		{
			_streamLock.Wait();
			try
			{
				_stream.SetLength(length);
			}
			finally
			{
				_streamLock.Release();
			}
		}

		/// <summary>
		/// int times uint is computed as long, so large ids don't wrap: blockSize 4096, blockId 3
		/// and offset 512 give 12800.
		/// </summary>
		public long GetBlockPosition(uint blockId)
			=> _blockSize * blockId + _blockOffset;
		
		public void Dispose()
		{
			_stream?.Dispose();
            _streamLock?.Dispose();
        }
	}
}
