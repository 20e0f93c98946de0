/*
 * Computes a 16-bit CRC with the reflected polynomial 0x8408, a zero start value and no final XOR,
 * using a 256-entry table that the static constructor builds once. The static ComputeChecksum
 * handles a whole sequence in one call. An instance instead collects bytes through PutByte or
 * PutBytes in its own running value, until Finalize or FinalizeBytes returns that value and resets
 * it to zero for the next message.
 */
using System;
using System.Collections.Generic;

namespace TorriBex.SmartCard.Reader.HID
{
    public class Crc16KermitCcitt
    {
        private const ushort Poly = 0x8408;

        private static UInt16[] table;

        static Crc16KermitCcitt()
        {
            table = new UInt16[256];

            // Each entry is the CRC of one byte value, shifted in LSB first. For i = 1 the eight
            // steps give 0x8408, 0x4204, 0x2102, 0x1081, 0x8C48, 0x4624, 0x2312 and finally
            // 0x1189.
            for (int i = 0; i < table.Length; i++)
            {
                int j;

                UInt16 crc = 0;

                UInt16 c = (UInt16)i;

                for (j = 0; j < 8; j++)
                {
                    if (((crc ^ c) & 0x0001) > 0)
                    {
                        crc = (ushort)((crc >> 1) ^ Poly);
                    }
                    else
                    {
                        crc >>= 1;
                    }

                    c >>= 1;
                }

                table[i] = crc;
            }
        }

        public static IEnumerable<byte> ComputeChecksum(IEnumerable<byte> data)
        {
            UInt16 crc = 0;

            foreach (byte b in data)
            {
                UInt16 index = (ushort)(crc ^ (b & 0xFF));

                crc = (ushort)((crc >> 8) ^ table[index & 0xFF]);
            }

            // BitConverter uses the machine byte order, so on a little-endian host the low CRC
            // byte comes first.
            return BitConverter.GetBytes(crc);
        }

        private ushort crc;

        public void PutByte(byte data)
        {
            UInt16 index = (ushort)(this.crc ^ (data & 0xFF));

            this.crc = (ushort)((this.crc >> 8) ^ table[index & 0xFF]);
        }

        public void PutBytes(byte[] bytes, int start, int count)
        {
            for (int i = 0; i < count; i++)
            {
                this.PutByte(bytes[start + i]);
            }
        }

        public void PutBytes(IEnumerable<byte> bytes)
        {
            foreach (byte b in bytes)
            {
                this.PutByte(b);
            }
        }

        public ushort Finalize()
        {
            ushort result = this.crc;

            this.crc = 0;

            return result;
        }

        public byte[] FinalizeBytes()
        {
            byte[] result = BitConverter.GetBytes(this.crc);

            this.crc = 0;

            return result;
        }
    }
}
