// Stands in for the BKSystem.IO BitStream library (not served by NuGet): only the members that
// FascnParser calls. Bits are kept most significant bit first.
using System.IO;

namespace BKSystem.IO
{
    /// <summary>
    /// A stream of bits read most significant bit first
    /// </summary>
    public class BitStream
    {
        private readonly byte[] bytes;
        private readonly long length;
        private long position;

        /// <summary>
        /// Takes the bits of the stream from its current position to its end
        /// </summary>
        public BitStream(Stream stream)
        {
            MemoryStream copy = new MemoryStream();
            stream.CopyTo(copy);
            bytes = copy.ToArray();
            length = bytes.LongLength * 8;
        }

        private BitStream(byte[] bytes, long length)
        {
            this.bytes = bytes;
            this.length = length;
        }

        /// <summary>
        /// Length in bits
        /// </summary>
        public long Length { get { return length; } }

        /// <summary>
        /// A new stream of the same length whose bits are these moved left by count; zero bits
        /// fill the end.
        /// </summary>
        public BitStream ShiftLeft(long count)
        {
            byte[] shifted = new byte[bytes.Length];
            for (long bit = 0; bit + count < length; bit++)
            {
                if (GetBit(bytes, bit + count))
                    shifted[bit / 8] |= (byte)(0x80 >> (int)(bit % 8));
            }
            return new BitStream(shifted, length);
        }

        /// <summary>
        /// Reads the next 8 bits as a byte, or -1 at the end of the stream. Bits past the end read
        /// as zero.
        /// </summary>
        public int ReadByte()
        {
            if (position >= length)
                return -1;
            int value = 0;
            for (int i = 0; i < 8; i++, position++)
                value = (value << 1) | (position < length && GetBit(bytes, position) ? 1 : 0);
            return value;
        }

        private static bool GetBit(byte[] data, long bit)
        {
            return (data[bit / 8] & (0x80 >> (int)(bit % 8))) != 0;
        }
    }
}
