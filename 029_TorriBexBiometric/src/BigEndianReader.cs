using System;
using System.Text;
using System.IO;

namespace TorriBex.Biometric
{
    /// <summary>
    /// Wraps a BinaryReader and reads integers most significant byte first, the mirror of
    /// BigEndianWriter. Byte arrays pass through unchanged.
    /// </summary>
    public class BigEndianReader : IDisposable
    {
        private BinaryReader mBaseReader;
        private bool ownReader = true; // true if the reader should close its underlying stream upon close/dispose.

        public BigEndianReader(Stream s, bool ownStream)
        {
            this.mBaseReader = new BinaryReader(s, Encoding.ASCII);
            this.ownReader = ownStream;
        }

        /// <summary>
        /// Owns the stream, so Dispose closes the BinaryReader and with it the stream.
        /// </summary>
        public BigEndianReader(Stream s)
            : this(s, true)
        {
        }

        public BigEndianReader(BinaryReader baseReader)
        {
            this.mBaseReader = baseReader;
            this.ownReader = true;
        }

        public byte ReadByte()
        {
            return this.mBaseReader.ReadByte();
        }

        public byte[] ReadBytes(int count)
        {
            return this.mBaseReader.ReadBytes(count);
        }

        public Int16 ReadInt16()
        {
            return BitConverter.ToInt16(ReadBigEndianBytes(2), 0);
        }

        public UInt16 ReadUInt16()
        {
            return BitConverter.ToUInt16(ReadBigEndianBytes(2), 0);
        }

        // Reads count bytes stored most significant first and returns them in host (LSB first)
        // order, ready for BitConverter. Throws EndOfStreamException when the stream ends early.
        public byte[] ReadBigEndianBytes(int count)
        {
            byte[] bytes = new byte[count];
            for (int j = count - 1; j >= 0; j--)
                bytes[j] = this.mBaseReader.ReadByte();
            return bytes;
        }

        public void Dispose()
        {
            if (this.ownReader)
            {
                this.mBaseReader.Dispose();
            }
        }
    }
}
