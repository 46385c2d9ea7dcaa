using System;
using System.IO;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// A read-only, seekable window [start, start + length) of another seekable stream: a file
    /// inside a package, or a byte range of a file. Windows nest; disposing the window disposes
    /// the inner stream.
    /// </summary>
    public class ContentMappedStream : Stream
    {
        private readonly Stream inner;
        private readonly long start;
        private readonly long length;
        private long position;

        public ContentMappedStream(Stream inner, long start, long length)
        {
            if (inner == null)
                throw new ArgumentNullException("inner");
            if (start < 0 || length < 0 || start + length > inner.Length)
                throw new ArgumentOutOfRangeException("length", "The window lies outside the stream.");
            this.inner = inner;
            this.start = start;
            this.length = length;
        }

        public override bool CanRead { get { return true; } }
        public override bool CanSeek { get { return true; } }
        public override bool CanWrite { get { return false; } }
        public override long Length { get { return this.length; } }

        public override long Position
        {
            get { return this.position; }
            set { this.Seek(value, SeekOrigin.Begin); }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            long left = this.length - this.position;
            if (left <= 0)
                return 0;
            if (count > left)
                count = (int)left;
            this.inner.Position = this.start + this.position;
            int read = this.inner.Read(buffer, offset, count);
            this.position += read;
            return read;
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            long target = origin == SeekOrigin.Begin ? offset : origin == SeekOrigin.Current ? this.position + offset : this.length + offset;
            if (target < 0)
                throw new IOException("An attempt was made to move the position before the beginning of the stream.");
            this.position = target;
            return target;
        }

        public override void Flush()
        {
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            throw new NotSupportedException();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                this.inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
