using System;
using System.Text;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Base32 (RFC 4648 alphabet, no padding) for licence keys and system IDs. Decoding ignores
    /// case, spaces and dashes.
    /// </summary>
    public static class Base32
    {
        private const string Alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567";

        public static string ToBase32(byte[] data)
        {
            var sb = new StringBuilder();
            int buffer = 0, bits = 0;
            foreach (byte b in data)
            {
                buffer = (buffer << 8) | b;
                bits += 8;
                while (bits >= 5)
                {
                    sb.Append(Alphabet[(buffer >> (bits - 5)) & 31]);
                    bits -= 5;
                }
            }
            if (bits > 0)
                sb.Append(Alphabet[(buffer << (5 - bits)) & 31]);
            return sb.ToString();
        }

        /// <summary>
        /// Returns the bytes, or an empty array when the text holds a character outside the alphabet.
        /// </summary>
        public static byte[] FromBase32(string text)
        {
            var result = new System.Collections.Generic.List<byte>();
            int buffer = 0, bits = 0;
            foreach (char c in (text ?? "").ToUpperInvariant())
            {
                if (c == ' ' || c == '-' || c == '=')
                    continue;
                int value = Alphabet.IndexOf(c);
                if (value < 0)
                    return new byte[0];
                buffer = (buffer << 5) | value;
                bits += 5;
                if (bits >= 8)
                {
                    result.Add((byte)(buffer >> (bits - 8)));
                    bits -= 8;
                }
            }
            return result.ToArray();
        }
    }
}
