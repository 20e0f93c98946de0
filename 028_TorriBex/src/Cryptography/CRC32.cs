/*
 * Implements a table-driven 32-bit CRC as a HashAlgorithm: a static table is built once per
 * process, HashCore folds each byte into crc32Value, and the result is the bitwise complement of
 * that value as four bytes. Initialize restarts the running value at 0xffffffff.
 */
namespace TorriBex.Cryptography
{
    using System;
    using System.Security.Cryptography;

    public class CRC32 : HashAlgorithm
    {
        #region Cyclic Redundancy Check

        private uint crc32Value = 0xffffffff;

        private static readonly uint[] crc32Table;

        static CRC32()
        {
            crc32Table = new uint[256];
            
            // Each entry is the byte value shifted right eight times, XORing in the constant
            // whenever the bit shifted out is 1, so one lookup replaces eight bitwise steps per
            // input byte.
            for (uint i = 0; i < 256; i++)
            {
                uint j = i;
                for (int k = 0; k < 8; k++)
                {
                    if ((j & 1) != 0)
                    {
                        j = 0xedb88320 ^ (j >> 1);
                    }
                    else
                    {
                        j >>= 1;
                    }
                }

                crc32Table[i] = j;
            }
        }

        public override byte[] Hash
        {
            get 
            {
                // A HashValue stored by the base class after finalising takes precedence and is
                // returned as a copy, so callers cannot alter the stored result.
                if (this.HashValue != null)
                {
                    return (byte[])this.HashValue.Clone();
                }

                byte[] hash = BitConverter.GetBytes(~this.crc32Value);
                // BitConverter uses the machine's byte order; on a little-endian machine this
                // reversal puts the most significant byte first.
                Array.Reverse(hash);
                return hash;
            }
        }

        public override int HashSize
        {
            get { return this.Hash.Length * 8; }
        }

        public override void Initialize()
        {
            this.crc32Value = 0xffffffff;
        }

        protected override void HashCore(byte[] array, int start, int size)
        {
            for (int i = start; i < start + size; i++)
            {
                // The low byte of the running value XOR the input byte picks the table entry,
                // which is then XORed with the upper 24 bits shifted down.
                byte index = (byte)(this.crc32Value ^ array[i]);
                this.crc32Value = CRC32.crc32Table[index] ^ ((this.crc32Value >> 8) & 0x00ffffff);
            }
        }

        protected override byte[] HashFinal()
        {
            // Clearing HashValue makes the Hash getter compute from crc32Value instead of
            // returning an earlier result.
            this.HashValue = null;
            return this.Hash;
        }
        #endregion
    }
}
