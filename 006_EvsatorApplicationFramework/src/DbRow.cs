/*
 * Wraps a data reader positioned on one row and gives typed, null-tolerant access to its columns
 * by ordinal or by name. Each typed getter pairs an overload that takes a caller default with one
 * that uses a built-in default: false, 0, DateTime.MinValue, an empty array, an empty string or
 * null. A DBNull or null value yields the default; any other value goes through Convert or a cast,
 * which throw on incompatible values. Because the row reads straight from the live reader, its
 * values follow whatever row the reader is on, so callers must read them before the reader
 * advances.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Drawing;
using System.IO;

namespace Evsator.Application.Framework
{
	public class	DbRow
	{
		private readonly DbDataReader	_reader;
		
		/// <summary>
		/// Only created inside the assembly, by DbSession.Query, one per Read of the shared reader.
		/// </summary>
		internal DbRow(DbDataReader reader)
		{
			_reader = reader;	
		}

		public object	this[string name]
		{
			get
			{
				return _reader[name];
			}
		}

		public object this[int ordinal]
		{
			get
			{
				return _reader[ordinal];
			}
		}

		/// <summary>
		/// Rebuilt on each access, listing column names in ordinal order.
		/// </summary>
		public string[] FieldNames
		{
			get
			{
				List<string>	result = new List<string>(_reader.FieldCount);

				for (int j = 0; j < _reader.FieldCount; ++j)
				{
					result.Add(_reader.GetName(j));
				}

				return result.ToArray();
			}
		}

		public bool GetBoolean(int fieldNum)
		{
			return GetBoolean(fieldNum, false);
		}

		public bool GetBoolean(int fieldNum, bool defaultValue)
		{
			// The indexer is read up to three times per call, each time going back to the reader.
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// Convert.ToBoolean treats any nonzero number as true and parses only "True" or
			// "False" strings, ignoring case; other strings throw.
			return Convert.ToBoolean(this[fieldNum]);
		}

		public bool GetBoolean(string fieldName)
		{
			return GetBoolean(fieldName, false);
		}

		public bool GetBoolean(string fieldName, bool defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToBoolean(this[fieldName]);
		}

		public byte GetByte(int fieldNum)
		{
			return GetByte(fieldNum, default(byte));
		}

		public byte GetByte(int fieldNum, byte defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// Values outside 0 to 255 throw an OverflowException, for example 300.
			return Convert.ToByte(this[fieldNum]);
		}

		public byte GetByte(string fieldName)
		{
			return GetByte(fieldName, default(byte));
		}

		public byte GetByte(string fieldName, byte defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToByte(this[fieldName]);
		}

		public byte[] GetByteArray(int fieldNum)
		{
			// Each call allocates a new empty array, so callers never share a default instance.
			return GetByteArray(fieldNum, new byte[] { });
		}

		public byte[] GetByteArray(int fieldNum, byte[] defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// The cast throws InvalidCastException when the column does not hold binary data.
			return (byte[])this[fieldNum];
		}

		public byte[] GetByteArray(string fieldName)
		{
			return GetByteArray(fieldName, new byte[] { });
		}

		public byte[] GetByteArray(string fieldName, byte[] defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return (byte[])this[fieldName];
		}

		public DateTime GetDateTime(int fieldNum)
		{
			return GetDateTime(fieldNum, DateTime.MinValue);
		}

		public DateTime GetDateTime(int fieldNum, DateTime defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// String values are parsed with the current culture's date format.
			return Convert.ToDateTime(this[fieldNum]);
		}

		public DateTime GetDateTime(string fieldName)
		{
			return GetDateTime(fieldName, DateTime.MinValue);
		}

		public DateTime GetDateTime(string fieldName, DateTime defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToDateTime(this[fieldName]);
		}

		public Image GetImage(int fieldNum)
		{
			return GetImage(fieldNum, null);
		}

		public Image GetImage(int fieldNum, Image defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// An empty byte field reaches Image.FromStream here and throws, whereas the by-name
			// overload returns null for it.
			// The stream stays open, since the image reads from it for its whole lifetime.
			return Image.FromStream(new MemoryStream(GetByteArray(fieldNum)));
		}

		public Image GetImage(string fieldName)
		{
			return GetImage(fieldName, null);
		}

		public Image GetImage(string fieldName, Image defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			byte[] data = GetByteArray(fieldName);

			// An empty array returns null rather than the caller's defaultValue.
			if (data == null || data.Length == 0)
			{
				return null;
			}

			return Image.FromStream(new MemoryStream(data));
		}

		public double GetDouble(int fieldNum)
		{
			return GetDouble(fieldNum, 0);
		}

		/// <summary>
		/// The default is a float widened to double, so 0.1f comes back as about 0.100000001490116.
		/// </summary>
		public double GetDouble(int fieldNum, float defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{ 
				return defaultValue;
			}

			return Convert.ToDouble(this[fieldNum]);
		}

		public double GetDouble(string fieldName, float defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToDouble(this[fieldName]);
		}

		public double GetDouble(string fieldName)
		{
			return GetDouble(fieldName, 0);
		}

		public short GetInt16(int fieldNum)
		{
			return GetInt16(fieldNum, default(short));
		}

		public short GetInt16(int fieldNum, short defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			return Convert.ToInt16(this[fieldNum]);
		}

		public short GetInt16(string fieldName)
		{
			return GetInt16(fieldName, default(short));
		}

		public short GetInt16(string fieldName, short defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToInt16(this[fieldName]);
		}

		public int GetInt32(int fieldNum)
		{
			return GetInt32(fieldNum, default(int));
		}

		public int GetInt32(int fieldNum, int defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// Convert.ToInt32 rounds fractional values to the nearest even integer, so 2.5 gives 2
			// and 3.5 gives 4.
			return Convert.ToInt32(this[fieldNum]);
		}

		public int GetInt32(string fieldName)
		{
			return GetInt32(fieldName, default(int));
		}

		public int GetInt32(string fieldName, int defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToInt32(this[fieldName]);
		}

		public long GetInt64(int fieldNum)
		{
			return GetInt64(fieldNum, default(long));
		}

		public long GetInt64(int fieldNum, long defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			return Convert.ToInt64(this[fieldNum]);
		}

		public long GetInt64(string fieldName)
		{
			return GetInt64(fieldName, default(long));
		}

		public long GetInt64(string fieldName, long defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToInt64(this[fieldName]);
		}

		public decimal GetDecimal(int fieldNum)
		{
			return GetDecimal(fieldNum, default(long));
		}

		/// <summary>
		/// The default is typed as long and widened to decimal, so only whole-number defaults can
		/// be passed.
		/// </summary>
		public decimal GetDecimal(int fieldNum, long defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			return Convert.ToDecimal(this[fieldNum]);
		}

		public decimal GetDecimal(string fieldName)
		{
			return GetDecimal(fieldName, default(long));
		}

		public decimal GetDecimal(string fieldName, long defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return Convert.ToDecimal(this[fieldName]);
		}

		public string GetString(int fieldNum)
		{
			return GetString(fieldNum, string.Empty);
		}

		public string GetString(int fieldNum, string defaultValue)
		{
			if (this[fieldNum] == DBNull.Value || this[fieldNum] == null)
			{
				return defaultValue;
			}

			// Trailing and leading whitespace is removed, so a fixed-width "abc  " returns "abc".
			return this[fieldNum].ToString().Trim();
		}

		public string GetString(string fieldName)
		{
			return GetString(fieldName, string.Empty);
		}

		public string GetString(string fieldName, string defaultValue)
		{
			if (this[fieldName] == DBNull.Value || this[fieldName] == null)
			{
				return defaultValue;
			}

			return this[fieldName].ToString().Trim();
		}

		/// <summary>
		/// Uses the same test as the typed getters, so true here means they would return their
		/// default.
		/// </summary>
		public bool IsNull(int fieldNum)
		{
			return this[fieldNum] == DBNull.Value || this[fieldNum] == null;
		}

		public bool IsNull(string fieldName)
		{
			return this[fieldName] == DBNull.Value || this[fieldName] == null;
		}
	}
}
