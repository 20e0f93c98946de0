using System;
using System.Globalization;
using System.Text;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Class used to parse GUID cards
    /// </summary>
    public class GuidParser
    {
        /// <summary>
        /// Parses the supplied 16-byte array into a 36-character string representation.
        /// </summary>
        /// <param name="data">The array of bytes to parse.</param>
        /// <returns>The resulting 36-character representation of a GUID.</returns>
        public string Parse(byte[] data)
        {
            // The bytes are written in the order given, not in the mixed-endian field order of
            // System.Guid.
            StringBuilder builder = new StringBuilder(data.Length * 2);

            foreach (byte b in data)
            {
                builder.AppendFormat(CultureInfo.CurrentCulture, "{0:x2}", b);
            }

            // The hyphens are inserted right to left, so the earlier offsets stay valid. From 16
            // bytes this gives the 8-4-4-4-12 layout.
            return builder.ToString().ToLower().Insert(20, "-").Insert(16, "-").Insert(12, "-").Insert(8, "-");
        }

        /// <summary>
        /// Converts a 36-character GUID string to a byte array.
        /// </summary>
        /// <param name="guidString">The 36-character string to convert.</param>
        /// <returns>The resulting byte array.</returns>
        public byte[] ConvertToBytes(string guidString)
        {
            // Hyphens are removed and every remaining pair is read as one hex byte. For example,
            // 36 characters give 32 hex digits and 16 bytes.
            string str = guidString.Replace("-", "");
            byte[] bytes = new byte[(str.Length + 1) / 2];
            for (int i = 0; i < bytes.Length; ++i)
            {
                bytes[i] = byte.Parse(str.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber);
            }
            return bytes;
        }
    }
}
