using System;
using System.IO;

namespace ElvaRiaPackageUtil.CvReader
{
    /// <summary>
    /// Presents the plain bytes of a file that CvCrypto.EncryptFile encrypted (ZalroNex.Encryption's
    /// scheme: the first 64 KB block is encrypted, the rest is plain; a shorter file is stored
    /// plain). The block is decrypted once on open; reads after it go to the file. Read-only and
    /// seekable; disposing it disposes the inner stream.
    /// </summary>
    public class CvDecryptedFileStream : Stream
    {
        private const int EncryptedBlockLength = 65536;

        private readonly Stream inner;
        private readonly byte[] plainBlock;
        private long position;

        public CvDecryptedFileStream(string path)
            : this(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {
        }

        public CvDecryptedFileStream(Stream encrypted)
        {
            if (encrypted == null)
                throw new ArgumentNullException("encrypted");
            this.inner = encrypted;
            if (encrypted.Length >= EncryptedBlockLength)
            {
                byte[] block = new byte[EncryptedBlockLength];
                encrypted.Position = 0;
                int read = 0;
                while (read < block.Length)
                {
                    int n = encrypted.Read(block, read, block.Length - read);
                    if (n <= 0)
                        throw new EndOfStreamException();
                    read += n;
                }
                this.plainBlock = new ZalroNex.Encryption().DecryptData(block);
            }
            else
            {
                this.plainBlock = new byte[0];
            }
        }

        public override bool CanRead { get { return true; } }
        public override bool CanSeek { get { return true; } }
        public override bool CanWrite { get { return false; } }
        public override long Length { get { return this.inner.Length; } }

        public override long Position
        {
            get { return this.position; }
            set { this.Seek(value, SeekOrigin.Begin); }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            long left = this.Length - this.position;
            if (left <= 0 || count <= 0)
                return 0;
            if (count > left)
                count = (int)left;
            int read = 0;
            if (this.position < this.plainBlock.Length)
            {
                read = (int)Math.Min(count, this.plainBlock.Length - this.position);
                Buffer.BlockCopy(this.plainBlock, (int)this.position, buffer, offset, read);
            }
            if (read < count)
            {
                this.inner.Position = this.position + read;
                read += this.inner.Read(buffer, offset + read, count - read);
            }
            this.position += read;
            return read;
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            long target = origin == SeekOrigin.Begin ? offset : origin == SeekOrigin.Current ? this.position + offset : this.Length + offset;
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
