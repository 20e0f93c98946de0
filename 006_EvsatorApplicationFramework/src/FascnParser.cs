using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Class used to parse FASC-N cards
    /// </summary>
    public class FascnParser
    {
        /// <summary>
        /// Parses the supplied 25-byte array into a 32-character string representation.
        /// </summary>
        /// <param name="data">The array of bytes to parse.</param>
        /// <returns>The resulting 32-character representation.</returns>
        public string Parse(byte[] data)
        {
            // The input is 25 bytes, which is 200 bits, or 40 five-bit characters.
            if (data.Length != 25)
            {
                throw new ArgumentException("FASC-N must be exactly 25 bytes.");
            }

            StringBuilder builder = new StringBuilder();
            BitArray bits = new BitArray(data);

            // reverse the bits

            for (int i = 0; i < bits.Length; i += 8)
            {
                for (int j = 0; j < 4; ++j)
                {
                    bool tmp = bits[i + j];
                    bits[i + j] = bits[i + (7 - j)];
                    bits[i + (7 - j)] = tmp;
                }
            }

            // parse into characters

            byte c = 0;
            // The last 10 bits are skipped. From the encoder below, those are the end sentinel and
            // the LRC character.
            for (int i = 0; i < bits.Length - 10; ++i)
            {
                // Each character has 4 data bits, low bit first, and a fifth parity bit. Start
                // sentinel 0xB and separator 0xD are left out of the output. The parity bit is
                // dropped by the "& 0xF" mask.
                c |= (byte)((bits[i] ? 0x01 : 0x0) << (i % 5));
                if ((i + 1) % 5 == 0)
                {
                    if (c != 0xB && c != 0xD) // don't include the start/end sentinels
                    {
                        builder.Append(c & 0xF);
                    }
                    c = 0;
                }
            }

            return builder.ToString();
        }

        /// <summary>
        /// Converts a 32-character string to a byte array.
        /// </summary>
        /// <param name="fascn">The 32-character string to convert.</param>
        /// <returns>The resulting byte array.</returns>
        public byte[] ConvertToBytes(string fascn)
        {
            if (fascn.Length != 32)
            {
                throw new ArgumentException("FASC-N must be exactly 32 characters.");
            }

            // These are bit offsets, not character counts. A separator is inserted when the write
            // position reaches one of them. For example, after the start sentinel and 4 digits the
            // position is 25.
            IList<int> lrcIndicies = new List<int>(new int[] { 25, 50, 85, 95, 105 });

            BitArray bits = new BitArray(200);
            int[] lrc = new int[4];
            int index = 0;

            // start sentinel
            AddCharacter(bits, 0xB, lrc, ref index);

            // add the characters
            foreach (char c in fascn)
            {
                // Only the low 4 bits of each character are used, so '0' through '9' map to 0
                // through 9.
                AddCharacter(bits, (byte)(c & 0x0F), lrc, ref index);

                if (lrcIndicies.Contains(index)) // add separator
                {
                    AddCharacter(bits, 0xD, lrc, ref index);
                }
            }

            // end sentinel
            AddCharacter(bits, 0xF, lrc, ref index);

            // longitudinal redundancy check bits
            byte lrcChar = (byte)0;
            for (int i = 0; i < 4; ++i)
            {
                // The LRC bit for each data bit position is 1 when that bit was set an odd number
                // of times across all characters written so far.
                lrcChar |= (byte)((lrc[i] % 2 == 0 ? 0 : 1) << (3 - i));
            }
            // This is the final character. Together the characters fill exactly 200 bits, which is
            // 25 bytes.
            AddCharacter(bits, lrcChar, lrc, ref index);

            // convert into byte array
            byte[] bs = new byte[bits.Length / 8];

            for (int i = 0; i < bs.Length; ++i)
            {
                bs[i] = 0;
                for (int j = 0; j < 8; ++j)
                {
                    // Packs the bits most significant first, the inverse of the reversal in Parse.
                    bs[i] |= (byte)((bits[i * 8 + j] ? 0x01 : 0x0) << (7 - j));
                }
            }

            return bs;
        }

        private static void AddCharacter(BitArray bits, byte character, int[] lrc, ref int index)
        {
            int parity = 0;
            for (int i = 0; i < 4; ++i)
            {
                bits[index + i] = (character & (1 << i)) == (1 << i);
                if (bits[index + i])
                {
                    ++parity;
                    ++lrc[3 - i];
                }
            }

            // The fifth bit makes the total number of set bits in the character odd.
            bits[index + 4] = parity % 2 == 0; // odd parity

            index += 5;
        }
    }
}
