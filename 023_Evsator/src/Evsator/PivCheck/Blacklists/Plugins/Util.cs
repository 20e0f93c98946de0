using System.Text;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    static internal class Util
    {
        /// <summary>
        /// Converts the specified byte array to a string in hex format with bytes delimited by ':' character.
        /// Returns "null" if the byte array is null or empty.
        /// </summary>
        /// <param name="bytes">byte array</param>
        internal static string ToHexString(byte[] bytes)
        {
            // Null and empty input both give the literal string "null", so the result is never
            // empty.
            if (bytes == null || bytes.Length == 0)
                return "null";

            var hex = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F' } ;
            var sb = new StringBuilder();
            foreach (byte t in bytes) {
                if (sb.Length != 0)
                    sb.Append(':');
                // The high nibble is written before the low nibble, and each byte is separated by
                // a colon. For example, bytes 0x0A and 0xFF give "0A:FF".
                sb.Append(hex[t >> 4]);
                sb.Append(hex[t & 0xF]);
            }
            return sb.ToString();
        }
    }
}
