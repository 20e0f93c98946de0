#region Using references

using System;
using System.Text;

#endregion

namespace Evsator.Commons {
	/// <summary>
	/// Miscellaneous static helper methods.
	/// </summary>
	public class Utilities
	{
		/// <summary>
		/// Converts a string consisting of a series of hex digits into its 
		/// byte-stream equivalent.
		/// </summary>
		/// <param name="hexString">A string of hex digits (0-9, A-F).</param>
		/// <returns></returns>
		public static byte[] ParseHexString(string hexString)
		{
			hexString = hexString ?? string.Empty;
			// A null input is treated as empty and gives an empty array; an odd trailing digit is
			// ignored, so "ABC" yields one byte, 0xAB.
			byte[] data = new byte[hexString.Length/2];
			for (int i = 0; i < data.Length; i++) {
				string hexChars = hexString.Substring(i*2, 2);
				// Throws FormatException when a pair is not valid hex.
				data[i] = Convert.ToByte(hexChars, 16);
			}
			return data;
		} // ParseHexString


		public static string ToHexString(byte data)
		{
			return ToHexString(new byte[]{data});
		} // ToHexString


		/// <summary>
		/// Converts a series of bytes into a string of hex digits.
		/// </summary>
		/// <param name="bytes"></param>
		/// <returns></returns>
		public static string ToHexString(byte[] bytes)
		{
			// A null or empty array both render as the text "null", so callers cannot tell them
			// apart from this string.
			string str = "null";
			if (bytes != null && bytes.Length > 0) {
				// Convert each byte into hex numbers to print
				char[] hex = new[] {
					'0', '1', '2', '3', '4', '5', '6', '7',
					'8', '9', 'A', 'B', 'C', 'D', 'E', 'F'
				};
				StringBuilder builder = new StringBuilder();
				foreach (byte b in bytes) {
					// Bytes are colon-separated, so { 0x0A, 0xFF } becomes "0A:FF".
					if (builder.Length > 0) builder.Append(':'); // Separator
					builder.Append(hex[b >> 4]);	// High nibble
					builder.Append(hex[b & 0x0f]); // Low nibble
				}
				str = builder.ToString();
			}
			return str;
		} // ToHexString


		private Utilities()
		{
		} // Constructor

	} // Utilities
} // Evsator
