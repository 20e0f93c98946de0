namespace TorriBex.Cryptography
{
    using System;

    /// <summary>
    /// CRC-16/CCITT (polynomial 0x1021, start value 0xFFFF) over the bytes of an RS485 frame.
    /// </summary>
    public class CRC16
    {
        private const ushort Polynomial = 0x1021;
        private const ushort Initial = 0xFFFF;
        private ushort register = Initial;

        public void PutByte(byte dataByte)
        {
            register ^= (ushort)(dataByte << 8);
            for (int i = 0; i < 8; i++)
            {
                register = (register & 0x8000) != 0
                    ? (ushort)((register << 1) ^ Polynomial)
                    : (ushort)(register << 1);
            }
        }

        public void PutBytes(byte[] bytes, int start, int count)
        {
            if (bytes.Length < (start + count))
            {
                throw new ArgumentOutOfRangeException();
            }

            for (int i = start; i < start + count; i++)
            {
                this.PutByte(bytes[i]);
            }
        }

        /// <summary>
        /// Returns the CRC and starts over.
        /// </summary>
        public ushort Done()
        {
            ushort ret = register;
            register = Initial;
            return ret;
        }
    }
}
