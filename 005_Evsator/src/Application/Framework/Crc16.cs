/*
 * Computes a 16-bit cyclic redundancy check from a 256-entry table. A constructor fills the table
 * once from a polynomial, 0xA001 unless one is given. ComputeChecksum then folds each byte into a
 * register that starts at zero and shifts right, so bits are taken least significant first.
 */
using System;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// This class implements a CRC-16 algorithm.
    /// </summary>
    public class Crc16
    {
        /// <summary>
        /// Calculate the checksum of a block of data.
        /// </summary>
        /// <returns>The CRC value.</returns>
        public UInt16 ComputeChecksum(Byte[] bytes)
        {
            UInt16 crc = 0;
            for (int i = 0; i < bytes.Length; ++i)
            {
                // The (Byte) cast keeps only the low byte of register XOR input as the table
                // index. An empty array returns 0.
                int index = (Byte)(crc ^ bytes[i]);
                crc = (UInt16)((crc >> 8) ^ _Table[index]);
            }
            return crc;
        }

        private readonly UInt16[] _Table = new UInt16[256];

        public Crc16()
        {
            Initialize(0xA001);
        }

        public Crc16(UInt16 polynomial)
        {
            Initialize(polynomial);
        }

        private void Initialize(UInt16 polynomial)
        {
            for (int i = 0; i < _Table.Length; ++i)
            {
                UInt16 value = (UInt16)i;
                UInt16 temp = 0;
                for (int j = 0; j < 8; ++j)
                {
                    // Each entry is the index byte run through eight right shifts, XORing in the
                    // polynomial when the outgoing bit is 1. With 0xA001, index 1 yields 0xC0C1.
                    if (((temp ^ value) & 0x01) != 0)
                    {
                        temp = (UInt16)((temp >> 1) ^ polynomial);
                    }
                    else
                    {
                        temp >>= 1;
                    }
                    value >>= 1;
                }
                _Table[i] = temp;
            }
        }
    }
}
