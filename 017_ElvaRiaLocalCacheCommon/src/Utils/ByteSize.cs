/*
 * Converts between bytes and KB, MB or GB using binary multiples, through three shared instances
 * that each hold their multiplier.
 */
namespace ElvaRia.LocalCache.Common.Utils
{
    public sealed class ByteSize
    {
        private readonly long _power;

        private const long KByte = 1024;
        private const long MByte = 1048576;
        private const long GByte = 1073741824;

        private ByteSize(long power)
        {
            _power = power;
        }

        /// <summary>
        /// MB.To(512) gives 536870912. Long multiplication is unchecked by default, so very large
        /// values wrap around.
        /// </summary>
        public long To(long value)
        {
            return value * _power;
        }

        /// <summary>
        /// Divides as double, so KB.From(1536) gives 1.5 rather than a truncated 1.
        /// </summary>
        public double From(long bytes)
        {
            return bytes / (double)_power;
        }

        public static ByteSize GB = new ByteSize(GByte);
        public static ByteSize MB = new ByteSize(MByte);
        public static ByteSize KB = new ByteSize(KByte);
    }
}
