using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.IO
{
    /// <summary>
    /// The content of a provider's response, read no faster than the throttler allows; disposing it
    /// disposes the response and its client.
    /// </summary>
    public class ProviderStream : Stream
    {
        private readonly HttpResponseMessage _response;
        private readonly Stream _content;
        private readonly IThrottler _throttler;
        private readonly IDisposable _client;
        private long _position;

        public string ContentType { get; }

        /// <summary>
        /// The Content-Length the provider gave, or null.
        /// </summary>
        public long? ContentLength { get; }

        public ProviderStream(HttpResponseMessage response, Stream content, IThrottler throttler, IDisposable client = null)
        {
            _client = client;
            _response = response;
            _content = content;
            _throttler = throttler;
            ContentType = response.Content.Headers.ContentType?.ToString() ?? "application/octet-stream";
            ContentLength = response.Content.Headers.ContentLength;
        }

        public override long Length => ContentLength ?? throw new NotSupportedException("The provider gave no length");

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
            var read = await _content.ReadAsync(buffer, offset, count, cancellationToken).ConfigureAwait(false);
            _position += read;
            if (read > 0 && _throttler != null)
            {
                await _throttler.ThrottleAsync(read, cancellationToken).ConfigureAwait(false);
            }

            return read;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _content.Dispose();
                _response.Dispose();
                _client?.Dispose();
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
