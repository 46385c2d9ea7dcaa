using System;

namespace ElvaRia.LocalCache.Caching.Utils
{
    /// <summary>
    /// A bit per block: set means allocated. The size is given in bytes (eight bits each).
    /// </summary>
    public class Bitmap
    {
        private readonly byte[] _bytes;

        public Bitmap(uint length)
        {
            _bytes = new byte[length];
        }

        private Bitmap(byte[] bytes)
        {
            _bytes = bytes;
        }

        /// <summary>
        /// Number of bits that a bitmap of the given byte length holds.
        /// </summary>
        public static uint GetCount(uint length) => length * 8;

        public int Count => _bytes.Length * 8;

        public bool Get(int bit) => (_bytes[bit >> 3] & (1 << (bit & 7))) != 0;

        public void Set(int bit, bool value)
        {
            if (value)
                _bytes[bit >> 3] |= (byte)(1 << (bit & 7));
            else
                _bytes[bit >> 3] &= (byte)~(1 << (bit & 7));
        }

        /// <summary>
        /// First clear bit in [start, end), or -1.
        /// </summary>
        public int FindFirstClear(int start, int end)
        {
            end = Math.Min(end, Count);
            for (var bit = start; bit < end; bit++)
            {
                // A full byte is skipped at once.
                if ((bit & 7) == 0 && _bytes[bit >> 3] == 0xFF && bit + 8 <= end)
                {
                    bit += 7;
                    continue;
                }

                if (!Get(bit)) return bit;
            }

            return -1;
        }

        /// <summary>
        /// Copies the bitmap into a page's bytes at offset.
        /// </summary>
        public void Write(byte[] bytes, int offset)
        {
            Buffer.BlockCopy(_bytes, 0, bytes, offset, _bytes.Length);
        }

        public static Bitmap Create(byte[] bytes)
        {
            return new Bitmap((byte[])bytes.Clone());
        }
    }
}
