namespace TorriBex.Utility
{
    using System;
    using System.Text;

    /// <summary>
    /// Hex text and bit order helpers for byte arrays.
    /// </summary>
    public static class HexExtensions
    {
        /// <summary>
        /// Upper-case hex digits, two per byte, no separators.
        /// </summary>
        public static string ToHexString(this byte[] data)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            StringBuilder text = new StringBuilder(data.Length * 2);
            foreach (byte value in data)
            {
                text.Append(value.ToString("X2"));
            }

            return text.ToString();
        }

        /// <summary>
        /// Reads two hex digits per byte; an odd length or a non-hex digit throws FormatException.
        /// </summary>
        public static byte[] FromHexString(this string data)
        {
            if (data == null)
                throw new ArgumentNullException("data");
            if (data.Length % 2 != 0)
                throw new FormatException("Hex string has an odd length.");

            byte[] result = new byte[data.Length / 2];
            for (int i = 0; i < result.Length; i++)
            {
                result[i] = Convert.ToByte(data.Substring(i * 2, 2), 16);
            }

            return result;
        }

        /// <summary>
        /// Reverses the bit string: the last bit of the last byte becomes the first bit of the first.
        /// </summary>
        public static byte[] ReverseBits(this byte[] data)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            byte[] result = new byte[data.Length];
            for (int i = 0; i < data.Length; i++)
            {
                byte value = data[data.Length - 1 - i];
                byte reversed = 0;
                for (int bit = 0; bit < 8; bit++)
                {
                    reversed = (byte)((reversed << 1) | ((value >> bit) & 1));
                }

                result[i] = reversed;
            }

            return result;
        }
    }
}
