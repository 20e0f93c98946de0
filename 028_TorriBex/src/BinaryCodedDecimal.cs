/*
 * Converts between decimal digit strings, integers and packed binary-coded decimal, where each
 * byte holds two digits with the high nibble first. ConvertToBinaryCodedDecimal packs an
 * even-length digit string into bytes, ConvertToString unpacks bytes back into digits, and
 * ConvertToInteger parses that string as a long. The endian flag reverses byte order relative to
 * digit order, so packing and unpacking with the same flag round-trips.
 */
namespace TorriBex
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Text.RegularExpressions;
    using TorriBex.Properties;

    public static class BinaryCodedDecimal
    {
        public static long ConvertToInteger(bool isLittleEndien, IEnumerable<byte> bcd)
        {
            return long.Parse(BinaryCodedDecimal.ConvertToString(isLittleEndien, bcd));
        }

        public static string ConvertToString(bool isLittleEndien, IEnumerable<byte> bcd)
        {
            StringBuilder value = new StringBuilder();
            if (isLittleEndien)
            {
                // Reversing first lets the loop always emit the most significant pair first;
                // little-endian {0x34, 0x12} gives "1234".
                bcd = bcd.Reverse();
            }

            foreach (byte x in bcd)
            {
                int right = x & 0x0f;
                // The high nibble is the earlier digit of the pair, so 0x12 produces "1" then "2".
                int left = (x & 0xf0) >> 4;

                value.Append(left.ToString());
                
                value.Append(right.ToString());
            }

            return value.ToString();
        }

        public static IEnumerable<byte> GetBinaryCodedDecimal(string value)
        {
            IEnumerable<byte> bcd = null;
            // Yields one unpacked byte per character with that digit's value, or 0 for a
            // non-digit, so "4a7" gives {4, 0, 7}; the Select is lazy and runs only when the
            // result is enumerated.
            bcd = value.ToCharArray().Select(x => 
                {
                    if (char.IsDigit(x))
                    {
                        return Convert.ToByte(Convert.ToInt16(new string(x, 1)));
                    }
                    else
                    {
                        return (byte)0;
                    }
                });

            return bcd;
        }

        public static IEnumerable<byte> GetBinaryCodedDecimal(long value)
        {
            return BinaryCodedDecimal.GetBinaryCodedDecimal(value.ToString());
        }

        public static byte[] ConvertToBinaryCodedDecimal(bool isLittleEndian, string bcdString)
        {
            bool isValid = true;
            isValid = isValid && !string.IsNullOrEmpty(bcdString);
            // Only non-empty strings made of whole digit pairs pass, so "123" and "" both raise
            // ArgumentException.
            isValid = isValid && Regex.IsMatch(bcdString, "^([0-9]{2})+$");

            if (isValid)
            {
                char[] chars = bcdString.ToCharArray();
                int nBytes = chars.Length / 2;
                byte[] retVal = new byte[nBytes];
                if (isLittleEndian)
                {
                    for (int i = 0; i < nBytes; i++)
                    {
                        // Byte i takes the i-th pair counted from the end: for "1234", nBytes is
                        // 2, i = 0 reads chars 2 and 3 giving 0x34, and i = 1 reads chars 0 and 1
                        // giving 0x12.
                        byte left = byte.Parse(chars[2 * (nBytes - 1) - 2 * i].ToString());
                        byte right = byte.Parse(chars[2 * (nBytes - 1) - 2 * i + 1].ToString());
                        retVal[i] = (byte)((left << 4) | (right));
                    }
                }
                else
                {
                    for (int i = 0; i < nBytes; i++)
                    {
                        byte left = byte.Parse(chars[2 * i].ToString());
                        byte right = byte.Parse(chars[2 * i + 1].ToString());
                        retVal[i] = (byte)((left << 4) | (right));
                    }
                }

                return retVal;
            }
            else
            {
                throw new ArgumentException(string.Format(Resource.InputInvalidException, bcdString));
            }
        }
    }
}
