/*
 * Computes a 32-bit cyclic redundancy check. The constructor fills a 256-entry table from a
 * polynomial, 0xEDB88320 unless one is given. ComputeChecksum feeds each byte least significant
 * bit first into a register that starts at all ones. The register is returned as is, with no final
 * inversion.
 */
using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// This class implements a CRC-32 algorithm.
	/// </summary>
    public class Crc32
    {
        /// <summary>
        /// Calculate the checksum of a block of data.
        /// </summary>
        /// <returns>The CRC value.</returns>
        public UInt32 ComputeChecksum(Byte[] bytes)
        {
            UInt32 crc = UInt32.MaxValue;
            for (int i = 0; i < bytes.Length; ++i)
            {
                // & binds tighter than ^, so the index is the register's low byte XOR the input
                // byte. An empty array returns UInt32.MaxValue.
                int index = (Byte)(crc & 0xff ^ bytes[i]);
                crc = (crc >> 8) ^ _Table[index];
            }
            return crc;
        }

        private readonly UInt32[] _Table = new UInt32[256];

        public Crc32()
        {
            Initialize(0xEDB88320);
        }

        public Crc32(UInt32 polynomial)
        {
            Initialize(polynomial);
        }

        private void Initialize(UInt32 polynomial)
        {
            for (int i = 0; i < _Table.Length; ++i)
            {
                UInt32 temp = (UInt32)i;
                for (int j = 0; j < 8; ++j)
                {
                    // Whenever the bit shifted out is 1, the polynomial is XORed in; entry 0
                    // therefore stays 0.
                    if ((temp & 0x1) != 0)
                    {
                        temp = (temp >> 1) ^ polynomial;
                    }
                    else
                    {
                        temp >>= 1;
                    }
                }
                _Table[i] = temp;
            }
        }
    }
}
