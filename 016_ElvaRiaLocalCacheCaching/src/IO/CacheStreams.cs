using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Models;
using ElvaRia.LocalCache.Caching.Stores;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Caching.IO
{
    /// <summary>
    /// A byte range of a complete cache object, read from its repository; seekable within the range.
    /// </summary>
    internal class CacheReadStream : Stream
    {
        private readonly ICacheStore _cacheStore;
        private readonly CacheObject _cacheObject;
        private readonly long _offset;
        private bool _disposed;

        public CacheReadStream(ICacheStore cacheStore, CacheObject cacheObject, long offset, long? length)
        {
            _cacheStore = cacheStore;
            _cacheObject = cacheObject;
            _offset = Math.Min(offset, cacheObject.File.Length);
            Length = Math.Min(length ?? long.MaxValue, cacheObject.File.Length - _offset);
        }

        public override long Length { get; }
        public override long Position { get; set; }
        public override bool CanRead => true;
        public override bool CanSeek => true;
        public override bool CanWrite => false;

        public override int Read(byte[] buffer, int offset, int count)
        {
            return ReadAsync(buffer, offset, count, CancellationToken.None).GetAwaiter().GetResult();
        }

        public override async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();
            count = (int)Math.Min(count, Length - Position);
            if (count <= 0) return 0;
            var read = await _cacheStore.ReadAsync(_cacheObject, _offset + Position, buffer, offset, count).ConfigureAwait(false);
            Position += read;
            return read;
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin: Position = offset; break;
                case SeekOrigin.Current: Position += offset; break;
                case SeekOrigin.End: Position = Length + offset; break;
            }

            return Position;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !_disposed)
            {
                _disposed = true;
                _cacheObject.File.Dispose();
            }

            base.Dispose(disposing);
        }

        public override void Flush()
        {
        }

        public override void SetLength(long value) => throw new NotSupportedException();
        public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
    }

    /// <summary>
    /// Streams a provider's content to the caller while writing it into a new cache object. The object
    /// is completed when the content ends whole; one not read to its end (or that the store could not
    /// take) is deleted when the stream is disposed.
    /// </summary>
    internal class CacheWriteStream : Stream
    {
        private readonly ICacheStore _cacheStore;
        private readonly CacheObject _cacheObject;
        private readonly ProviderStream _source;
        private readonly Action _onDisposed;
        private readonly ILogger _logger;
        private long _position;
        private bool _failed;
        private bool _completed;
        private bool _disposed;

        public CacheWriteStream(ICacheStore cacheStore, CacheObject cacheObject, ProviderStream source, Action onDisposed, ILogger logger)
        {
            _cacheStore = cacheStore;
            _cacheObject = cacheObject;
            _source = source;
            _onDisposed = onDisposed;
            _logger = logger;
        }

        public override long Length => _source.Length;

        public override long Position
        {
            get => _position;
            set => throw new NotSupportedException();
        }

        public override bool CanRead => true;
        public override bool CanSeek => false;
        public override bool CanWrite => false;

        public override int Read(byte[] buffer, int offset, int count)
        {
            return ReadAsync(buffer, offset, count, CancellationToken.None).GetAwaiter().GetResult();
        }

        public override async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            var read = await _source.ReadAsync(buffer, offset, count, cancellationToken).ConfigureAwait(false);
            if (read > 0)
            {
                if (!_failed)
                {
                    try
                    {
                        await _cacheStore.WriteAsync(_cacheObject, _position, buffer, offset, read).ConfigureAwait(false);
                    }
                    catch (Exception e)
                    {
                        // The caller still gets the whole file; only the cache copy is given up.
                        _logger.LogWarning(e, "Failed to write cache object {Id}", _cacheObject.Id);
                        _failed = true;
                    }
                }

                _position += read;
            }
            else if (!_completed && !_failed && (_source.ContentLength == null || _source.ContentLength == _position))
            {
                await _cacheStore.SetLength(_cacheObject, _position).ConfigureAwait(false);
                await _cacheStore.MarkComplete(_cacheObject).ConfigureAwait(false);
                _completed = true;
            }

            return read;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !_disposed)
            {
                _disposed = true;
                _source.Dispose();
                try
                {
                    if (!_completed)
                    {
                        _logger.LogInformation("Cache object {Id} is incomplete and is deleted", _cacheObject.Id);
                        _cacheStore.DeleteObject(_cacheObject).GetAwaiter().GetResult();
                    }
                }
                catch (Exception e)
                {
                    _logger.LogWarning(e, "Failed to delete incomplete cache object {Id}", _cacheObject.Id);
                }
                finally
                {
                    _cacheObject.File.Dispose();
                    _onDisposed?.Invoke();
                }
            }

            base.Dispose(disposing);
        }

        public override void Flush()
        {
        }

        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
        public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
    }
}
