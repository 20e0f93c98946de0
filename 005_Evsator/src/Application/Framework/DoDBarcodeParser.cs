/*
 * Turns a card ID string into a 31-byte (248-bit) value. The constructor checks the string's
 * characters. Its length (18, 21 or 24) and upper-cased first character then pick two substrings
 * and the bit widths they and the whole ID fill, and every field is set only there. Get248Bit
 * decodes the first substring with Base32Decode and the second with Base36Decode. It writes both,
 * plus the ASCII bytes of the whole ID, as zero-padded binary strings, joins them and packs the
 * bits into bytes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using log4net;
using Org.BouncyCastle.Math;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// This class parses the DOD Common Access Card's two dimensional barcode on the back
    /// of the card and deciphers the card's unique electronic identifier (EDI PN).
    /// 
    /// See http://www.cac.mil/docs/CAC_Barcode_21.pdf
    /// </summary>
    public class DoDBarcodeParser
    {
        /// <summary>
        /// Shared by all instances. It is used only for debug output and for nothing that changes a
        /// result.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(DoDBarcodeParser));

        private readonly String cardId;
        private readonly String first;
        private readonly String second;
        /// <summary>
        /// In every length case firstBits + secondBits + barcodeBits equals bitLength: 30+26+168 =
        /// 224, 34+8+144 = 186, 30+26+192 = 248.
        /// </summary>
        private readonly int firstBits;
        private readonly int secondBits;
        private readonly int barcodeBits;
        private readonly int bitLength;
        public int BitLength { get { return bitLength; } }
        /// <summary>
        /// Decodes first again on each read, without caching.
        /// </summary>
        public String Converted { get { return Base32Decode(first).ToString(); } }

        public DoDBarcodeParser(String cardId)
        {
            this.cardId = cardId;
            log.DebugFormat("Processing DoD card ID: {0}", cardId);
            // The pattern has no anchors, so any run of 18 to 24 letters, digits, dots or spaces
            // inside the string passes. The length switch below is what limits accepted IDs to 18,
            // 21 or 24 characters.
            if (!Regex.IsMatch(cardId, "[a-zA-Z0-9. ]{18,24}"))
            {
                throw new Exception("Invalid DoD CAC barcode: " + cardId);
            }

            char vc = cardId.ToUpper()[0];
            switch (cardId.Length)
            {
                // barcodeBits is the ID length times 8, one byte per ASCII character. second is
                // the last four characters, and the version letter picks whether first starts at
                // index 1 or 7.
                case 21: // 224-bit barcode
                    bitLength = 224;
                    firstBits = 30;
                    secondBits = 26;
                    barcodeBits = 168;
                    second = cardId.Substring(17, 4);
                    switch (vc)
                    {
                        case 'A':
                        case 'B':
                        case 'C':
                        case 'D':
                        case 'E':
                        case 'F':
                        case 'I':
                        case 'J':
                        case 'K':
                        case 'L':
                        case 'M':
                            first = cardId.Substring(1, 6);
                            break;
                        case 'G':
                        case 'H':
                            first = cardId.Substring(7, 6);
                            break;
                        default:
                            throw new Exception("Unknown version code: " + vc);
                    }
                    break;

                // Here second is the single last character, and first is seven characters starting
                // at index 8 for '1' or index 1 for '4'.
                case 18: // 186-bit barcode
                    bitLength = 186;
                    firstBits = 34;
                    secondBits = 8;
                    barcodeBits = 144;
                    second = cardId.Substring(17, 1);
                    switch (vc)
                    {
                        case '1':
                            first = cardId.Substring(8, 7);
                            break;
                        case '4':
                            first = cardId.Substring(1, 7);
                            break;
                        default:
                            throw new Exception("Unknown version code: " + vc);
                    }
                    break;

                case 24: // 248 bit barcode
                    bitLength = 248;
                    firstBits = 30;
                    secondBits = 26;
                    barcodeBits = 192;
                    // Indices 20 to 23 are the last four characters of the 24-character ID.
                    second = cardId.Substring(20, 4);
                    switch (vc)
                    {
                        case '1':
                        case '2':
                        case '3':
                        case '4':
                        case '5':
                        case '6':
                        case '9':
                            first = cardId.Substring(1, 6);
                            break;

                        case '7':
                        case '8':
                            first = cardId.Substring(7, 6);
                            break;
                        default:
                            throw new Exception("Unknown version code: " + vc);
                    }
                    break;
                default:
                    throw new Exception("Invalid DoD CAC barcode: " + cardId);
            }
        }

        public byte[] Get248Bit()
        {
            // The library should take care of "padding" into bytes as needed.
            Int64 i1 = Base32Decode(first);
            Int64 i2 = Base36Decode(second);

            log.DebugFormat("First: {0}, decoded: {1}, second: {2}, decoded: {3}", first, i1, second, i2);
            // PadLeft only adds leading zeros and never truncates, so a value wider than firstBits
            // makes the string longer. For example, a decoded 10 becomes "1010" padded to 30
            // digits.
            String b1 = new BigInteger(i1.ToString()).ToString(2).PadLeft(firstBits, '0');
            String b2 = new BigInteger(i2.ToString()).ToString(2).PadLeft(secondBits, '0');
            // Every byte from an ASCII encoding is below 0x80, so the BigInteger is positive.
            // Padding to barcodeBits restores the leading zero bits that ToString drops from the
            // first character.
            String b3 = new BigInteger(Encoding.ASCII.GetBytes(cardId)).ToString(2).PadLeft(barcodeBits, '0');

            // Adds leading zeros so the 224- and 186-bit layouts also fill 248 bits.
            String bits = (b1 + b2 + b3).PadLeft(248, '0');

            log.DebugFormat("Full bit string: {0}", bits);
            // ToByteArrayUnsigned adds no sign byte when the top bit is set, but may drop
            // leading zero bytes.
            byte[] bytes = new BigInteger(bits, 2).ToByteArrayUnsigned();

            using (MemoryStream ms = new MemoryStream())
            {
                // Leading zero bytes are written so the result reaches 31 bytes (248 / 8); the
                // unsigned conversion of a 248-bit value never exceeds 31 bytes.
                for (int i = 0; i < 31 - bytes.Length; i++)
                    ms.WriteByte(0x00);

                ms.Write(bytes, 0, bytes.Length);
                bytes = ms.ToArray();
            }

            if (log.IsDebugEnabled)
            {
                log.DebugFormat("Converted barcode: {0}", ToHexString(bytes));
                int cLen = firstBits + secondBits + barcodeBits;
                // The shift moves the last bit up to a byte boundary, adding at least one bit: a
                // full zero byte when cLen is a multiple of 8 (224 gives 8, 248 gives 8), while
                // 186 gives 6. This value is only logged, and the returned bytes are unaffected.
                BigInteger bi = new BigInteger(bits, 2).ShiftLeft((cLen / 8 + 1) * 8 - cLen);
                log.DebugFormat("Converted barcode (zero padded): {0}", ToHexString(bi.ToByteArray()));
            }

            return bytes;
        }

        /// <summary>
        /// Perform a base-32 decoding given the barcode portion of the input
        /// string.
        /// </summary>
        /// <param name="input">the barcode part of the input.</param>
        /// <returns>an int64 converted base32 value.</returns>
        private static Int64 Base32Decode(String input)
        {
            // Reversing makes exponent 0 apply to the last character. With the 32-character
            // alphabet, "10" decodes to 1*32 + 0 = 32.
            char[] ca = input.ToLower().ToCharArray();
            Array.Reverse(ca);
            String reversed = new String(ca);

            Int64 value = 0;
            int exponent = 0;
            foreach (char c in reversed)
            {
                // A character outside the alphabet gives IndexOf -1 and subtracts its place value.
                value += ("0123456789abcdefghijklmnopqrstuv".IndexOf(c) * (Int64)Math.Pow(32, exponent));
                ++exponent;
            }

            return value;
        }

        /// <summary>
        /// Perform base-36 decoding
        /// </summary>
        /// <param name="input">the part of the input to decode.</param>
        /// <returns>the decoded value.</returns>
        private static Int64 Base36Decode(String input)
        {
            Int64 value = 0;
            String lInput = input.ToLower();
            for (int i = 0; i < input.Length; ++i)
            {
                // Each digit is an index into a 38-character alphabet, but positions are weighted
                // by powers of 100 rather than 36. For example, "12" decodes to 1*100 + 2 = 102
                // and "ab" to 10*100 + 11 = 1011.
                value += ("0123456789abcdefghijklmnopqrstuvwxyz .".IndexOf(lInput[i]) * (Int64)Math.Pow(100, input.Length - i - 1));
            }

            return value;
        }

        private static String ToHexString(ICollection<byte> data)
        {
            // Each byte is written as two hex digits plus a colon, and the final colon is cut off.
            // For example, {0x0A, 0xFF} gives "0A:FF", and an empty collection gives "".
            StringBuilder sb = new StringBuilder(data.Count * 3);
            foreach (byte b in data)
                sb.Append(String.Format("{0:X2}:", b));
            if (sb.Length > 0)
                return sb.ToString(0, sb.Length - 1);
            else
                return "";
        }
    }
}
