using System;
using System.IO;

namespace ElvaRia.LocalCache.Caching.Utils
{
    /// <summary>
    /// Reads little-endian values from a page's bytes, from a moving position.
    /// </summary>
    public class ByteReader
    {
        private readonly BinaryReader _reader;

        public ByteReader(byte[] bytes)
        {
            _reader = new BinaryReader(new MemoryStream(bytes, false));
        }

        public ushort ReadUInt16() => _reader.ReadUInt16();
        public int ReadInt32() => _reader.ReadInt32();
        public uint ReadUInt32() => _reader.ReadUInt32();
        public long ReadInt64() => _reader.ReadInt64();
        public ulong ReadUInt64() => _reader.ReadUInt64();

        /// <summary>
        /// Throws when fewer than count bytes are left.
        /// </summary>
        public byte[] ReadBytes(int count)
        {
            var bytes = _reader.ReadBytes(count);
            if (bytes.Length != count) throw new EndOfStreamException();
            return bytes;
        }

        public byte[] ReadToEnd()
        {
            var stream = _reader.BaseStream;
            return _reader.ReadBytes((int)(stream.Length - stream.Position));
        }

        public long Seek(long offset, SeekOrigin origin) => _reader.BaseStream.Seek(offset, origin);
    }

    /// <summary>
    /// Writes little-endian values into a page's bytes (a fixed-size array), from a moving position.
    /// </summary>
    public class ByteWriter
    {
        private readonly BinaryWriter _writer;

        public ByteWriter(byte[] bytes)
        {
            _writer = new BinaryWriter(new MemoryStream(bytes, true));
        }

        public void Write(ushort value) => _writer.Write(value);
        public void Write(int value) => _writer.Write(value);
        public void Write(uint value) => _writer.Write(value);
        public void Write(long value) => _writer.Write(value);
        public void Write(ulong value) => _writer.Write(value);
        public void Write(byte[] value) => _writer.Write(value);

        public long Seek(long offset, SeekOrigin origin) => _writer.BaseStream.Seek(offset, origin);
    }
}
