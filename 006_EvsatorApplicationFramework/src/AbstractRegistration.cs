/*
 * Builds a typed read API on top of one abstract lookup, Get(key, defaultValue), which subclasses
 * supply. Each one-argument getter forwards to its two-argument overload with a zero, false, null,
 * MinValue or empty-string default. The numeric, boolean, date and enum getters first render the
 * stored object as text through GetString, then parse that text, and fall back to the default
 * whenever parsing fails. Byte arrays, images and base64 strings are converted into one another,
 * so a value stored in one of these forms can be read back in another.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Evsator.Application.Framework
{
	public abstract class AbstractRegistration : IRegistration
	{
		public abstract int Count { get; }
		public abstract ICollection<string> Keys { get; }

		/// <summary>
		/// This is the only abstract lookup. Every typed getter reaches stored data through
		/// Get(key), which passes a null default, so the typed defaults apply only after conversion
		/// fails.
		/// </summary>
		public abstract object Get(string key, object defaultValue);

		public object Get(string key)
		{
			return Get(key, null);
		}

		public bool GetBool(string key)
		{
			return GetBool(key, false);
		}

		public bool GetBool(string key, bool defaultValue)
		{
			bool result;
			// A missing key reaches TryParse as an empty string and yields the default.
			// bool.TryParse ignores case, so "TRUE" gives true, but a stored "1" fails and gives
			// the default.
			return bool.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public byte GetByte(string key)
		{
			return GetByte(key, 0);
		}

		public byte GetByte(string key, byte defaultValue)
		{
			byte result;
			return byte.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public byte[] GetByteArray(string key)
		{
			return GetByteArray(key, null);
		}

		public byte[] GetByteArray(string key, byte[] defaultValue)
		{
			var val = Get(key);

			var image = val as Image;
			if (image != null)
			{
				using (var stream = new MemoryStream())
				{
					// A stored Image is re-encoded as JPEG, so the returned bytes are a fresh
					// encoding and not the bytes the image was loaded from.
					image.Save(stream, ImageFormat.Jpeg);
					return stream.ToArray();
				}
			}

			var bytes = val as byte[];
			// An empty array is not returned and not treated as a string, so it falls through to
			// the default.
			if (bytes != null && bytes.Length > 0)
				return bytes;

			var str = val as string;
			if (str != null)
				try
				{
					// Text that is not valid base64 throws a FormatException here, which is
					// swallowed so the caller gets the default.
					return Convert.FromBase64String(str);
				}
				catch (Exception)
				{
				}

			return defaultValue;
		}

		public DateTime GetDateTime(string key)
		{
			return GetDateTime(key, DateTime.MinValue);
		}

		public DateTime GetDateTime(string key, DateTime defaultValue)
		{
			DateTime result;
			// Parsing uses the current culture, so the same stored text can produce different
			// dates on machines with different regional settings.
			return DateTime.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public decimal GetDecimal(string key)
		{
			return GetDecimal(key, decimal.Zero);
		}

		public decimal GetDecimal(string key, decimal defaultValue)
		{
			decimal result;
			return decimal.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public double GetDouble(string key)
		{
			return GetDouble(key, 0.0);
		}

		public double GetDouble(string key, double defaultValue)
		{
			double result;
			return double.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public E GetEnum<E>(string key)
		{
			return GetEnum(key, default(E));
		}

		public E GetEnum<E>(string key, E defaultValue)
		{
			var str = GetString(key);
			try
			{
				// An empty or missing value skips parsing. Enum.Parse ignores case and also
				// accepts numeric text, so "7" parses even if no member has that value; unknown
				// names throw and produce the default.
				if (!string.IsNullOrEmpty(str))
					return (E) Enum.Parse(typeof (E), str, true);
			}
			catch (Exception)
			{
			}
			return defaultValue;
		}

		public float GetFloat(string key)
		{
			return GetFloat(key, 0.0f);
		}

		public float GetFloat(string key, float defaultValue)
		{
			float result;
			return float.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public Image GetImage(string key)
		{
			return GetImage(key, null);
		}

		public Image GetImage(string key, Image defaultValue)
		{
			var val = Get(key);

			var image = val as Image;
			if (image != null)
				return image;

			var bytes = val as byte[];
			// Bytes that do not decode as an image throw and are swallowed. Because the value is
			// not also a string, the method then returns the default.
			if (bytes != null && bytes.Length > 0)
				try
				{
					return Image.FromStream(new MemoryStream(bytes));
				}
				catch (Exception)
				{
				}

			var str = val as string;
			if (str != null)
				try
				{
					var data = Convert.FromBase64String(str);
					// The string must be non-empty base64 that decodes to a readable image; any
					// failure along the way ends at the default.
					if (data.Length > 0)
						return Image.FromStream(new MemoryStream(data));
				}
				catch (Exception)
				{
				}

			return defaultValue;
		}

		public short GetInt16(string key)
		{
			return GetInt16(key, 0);
		}

		public short GetInt16(string key, short defaultValue)
		{
			short result;
			return short.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public int GetInt32(string key)
		{
			return GetInt32(key, 0);
		}

		public int GetInt32(string key, int defaultValue)
		{
			int result;
			return int.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public long GetInt64(string key)
		{
			return GetInt64(key, 0);
		}

		public long GetInt64(string key, long defaultValue)
		{
			long result;
			return long.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public sbyte GetSByte(string key)
		{
			return GetSByte(key, 0);
		}

		public sbyte GetSByte(string key, sbyte defaultValue)
		{
			sbyte result;
			return sbyte.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public string GetString(string key)
		{
			// Using an empty-string default here means every parser sees "" for a missing key,
			// never null.
			return GetString(key, string.Empty);
		}

		public string GetString(string key, string defaultValue)
		{
			var val = Get(key);
			// The default is used only when the key is absent or holds null. An empty byte array
			// returns an empty string, not the default.
			if (val == null)
				return defaultValue;

			var bytes = val as byte[];
			if (bytes != null)
				return bytes.Length > 0 ? Convert.ToBase64String(bytes) : string.Empty;

			var image = val as Image;
			if (image != null)
				using (var stream = new MemoryStream())
				{
					// An Image is stored as text as base64-encoded JPEG bytes, which matches what
					// GetByteArray and GetImage decode.
					image.Save(stream, ImageFormat.Jpeg);
					return Convert.ToBase64String(stream.ToArray());
				}

			// Convert.ToString formats with the current culture, so a stored double 1.5 may come
			// out as "1,5" and fail an invariant-format reader.
			return Convert.ToString(val);
		}

		public ushort GetUInt16(string key)
		{
			return GetUInt16(key, 0);
		}

		public ushort GetUInt16(string key, ushort defaultValue)
		{
			ushort result;
			return ushort.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public uint GetUInt32(string key)
		{
			return GetUInt32(key, 0);
		}

		public uint GetUInt32(string key, uint defaultValue)
		{
			uint result;
			return uint.TryParse(GetString(key), out result) ? result : defaultValue;
		}

		public ulong GetUInt64(string key)
		{
			return GetUInt64(key, 0);
		}

		public ulong GetUInt64(string key, ulong defaultValue)
		{
			ulong result;
			return ulong.TryParse(GetString(key), out result) ? result : defaultValue;
		}
	}
}
