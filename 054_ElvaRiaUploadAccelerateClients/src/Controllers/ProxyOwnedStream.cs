using System;
using System.IO;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    /// <summary>
    /// A data stream received from a host, read through the client proxy that received it: closing
    /// the stream closes the proxy.
    /// </summary>
    internal class ProxyOwnedStream : Stream
    {
        private Stream source;
        private IDisposable proxy;

        public ProxyOwnedStream(Stream source, IDisposable proxy)
        {
            this.source = source;
            this.proxy = proxy;
        }

        public override bool CanRead { get { return source.CanRead; } }
        public override bool CanSeek { get { return source.CanSeek; } }
        public override bool CanWrite { get { return false; } }
        public override long Length { get { return source.Length; } }
        public override long Position { get { return source.Position; } set { source.Position = value; } }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) { return source.Read(buffer, offset, count); }
        public override long Seek(long offset, SeekOrigin origin) { return source.Seek(offset, origin); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
        public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing && proxy != null)
            {
                try { source.Dispose(); }
                catch { }
                proxy.Dispose();
                proxy = null;
            }
            base.Dispose(disposing);
        }
    }
}
