/*
 * Holds a named set of typed fields and writes them to, or reads them from, a stream in a
 * length-prefixed binary form. The Add overloads and AddFile fill the message. Send has
 * WriteToStream build the body in memory or in a temp file, writes a 4-byte length and then the
 * body, and finally clears the message. FromStream runs MessageParser, which reads the length,
 * name, field count and each field into a new instance, so file fields arrive as byte arrays. The
 * Get methods read values back, and GetBytes loads file fields on demand.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace Evsator.Protocol.Manager
{
	/// <summary>
	/// Classes to manually marshal a message object to and from a network stream.
	/// </summary>
	internal class ProtocolMessage : IProtocolMessage
	{
		private string _name = "Unnamed";
		/// <summary>
		/// Field values by name; each must be a string, int, bool, long, double, DateTime, byte
		/// array or null, or Send throws.
		/// </summary>
		readonly Dictionary<string, object> _members = new Dictionary<string, object>();
		/// <summary>
		/// Maps a field name to a file path whose content is read only when sent or loaded by
		/// GetBytes.
		/// </summary>
		readonly Dictionary<string, string> fieldFiles = new Dictionary<string, string>();
		/// <summary>
		/// Paths that Clear deletes, and that GetBytes deletes once it has loaded them.
		/// </summary>
		readonly List<string> filesToDelete = new List<string>();
		public static string DataDir = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);

		public ProtocolMessage() {}

		public ProtocolMessage(string name)
		{
			_name = name;
		}

		/// <summary>
		/// Builds a reply named ResponseMessage whose ResponseCode field holds the given code.
		/// </summary>
		public ProtocolMessage(int responseCode)
		{
			_name = "ResponseMessage";

			_members.Add("ResponseCode", responseCode);
		}

		public string Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
			}
		}

		/// <summary>
		/// Each Add replaces any earlier value under the same name, so the last call wins.
		/// </summary>
		public void Add(string fieldName, bool value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		public void Add(string fieldName, int value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		public void Add(string fieldName, long value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		public void Add(string fieldName, string value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		public void Add(string fieldName, double value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		public void Add(string fieldName, DateTime value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		/// <summary>
		/// The array itself is stored, so changes the caller makes to it before Send are what gets
		/// sent.
		/// </summary>
		public void Add(string fieldName, byte[] buffer)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, buffer);

		}

		public void Add(string fieldName, byte[] buffer, int offset, int count)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			// The slice is copied into a new array, so later changes to buffer do not reach the
			// message; Array.Copy throws if offset plus count runs past its end.
			byte[] buf2 = new byte[count];

			Array.Copy(buffer, offset, buf2, 0, count);

			_members.Add(fieldName, buf2);

		}

		/// <summary>
		/// Add a file field to send.  The file length is limited to Int32.MaxValue.
		/// </summary>
		/// <param name="fieldName"></param>
		/// <param name="filename"></param>
		/// <param name="deleteAfterSend"></param>
		public void AddFile(string fieldName, string filename, bool deleteAfterSend)
		{
			// A _members entry with the same name is still written as well; the file field is
			// written after it, so the parser's replacing Add keeps the file content.
			fieldFiles[fieldName] = filename;

			if (deleteAfterSend)
				filesToDelete.Add(filename);
		}

		public void Add(string fieldName, object value)
		{
			if (_members.ContainsKey(fieldName))
				_members.Remove(fieldName);

			_members.Add(fieldName, value);
		}

		/// <summary>
		/// The dictionary indexer throws KeyNotFoundException for an absent name, and file fields
		/// are not looked up here.
		/// </summary>
		public object Get(string fieldName)
		{
			return _members[fieldName];
		}

		public bool GetBoolean(string fieldName)
		{
			return (bool) _members[fieldName];
		}

		public int GetInt(string fieldName)
		{
			// Unboxing needs the exact stored type: a field added as int and read with GetLong
			// throws InvalidCastException.
			return (int) _members[fieldName];
		}

		public long GetLong(string fieldName)
		{
			return (long) _members[fieldName];
		}

		public string GetString(string fieldName)
		{
			return _members[fieldName] as string;
		}

		public double GetDouble(string fieldName)
		{
			return (double) _members[fieldName];
		}

		public DateTime GetDateTime(string fieldName)
		{
			return (DateTime) _members[fieldName];
		}

		public byte[] GetBytes(string fieldName)
		{
			// Stored bytes come first; otherwise a file field is read whole, cached in _members,
			// dropped from fieldFiles and deleted if marked, so a second call returns the cached
			// array.
			if (_members.ContainsKey(fieldName))
				return _members[fieldName] as byte[];

			if (fieldFiles.ContainsKey(fieldName))
			{
				string filename = fieldFiles[fieldName];

				FileInfo fileInfo = new FileInfo(filename);

				byte[] buffer = new byte[fileInfo.Length];

				using (FileStream fs = File.OpenRead(filename))
					fs.Read(buffer, 0, buffer.Length);

				_members[fieldName] = buffer;

				fieldFiles.Remove(fieldName);

				if (filesToDelete.Contains(filename))
					File.Delete(filename);

				return buffer;
			}

			return null;
		}

		public void GetBytesToFile(string fieldName, string filename)
		{
			if (fieldFiles.ContainsKey(fieldName))
			{
				// Paths are compared ignoring case; when they match, the file is already in place
				// and nothing happens.
				if (!fieldFiles[fieldName].Equals(filename, StringComparison.InvariantCultureIgnoreCase))
				{
					// Exists and different file
					if (File.Exists(filename))
						File.Delete(filename);

					// The file is moved, not copied, so the source path no longer exists
					// afterwards.
					File.Move(fieldFiles[fieldName], filename);
				}
			}
			else
			{
				byte[] buffer = GetBytes(fieldName);

				// No file is created when the field exists in neither dictionary.
				if (buffer != null)
				{
					using (FileStream fs = File.Create(filename))
						fs.Write(buffer, 0, buffer.Length);
				}
			}
		}

		public void Clear()
		{
			// Only values and marked files are removed; entries in fieldFiles stay.
			_members.Clear();

			foreach (string file in filesToDelete)
				if (File.Exists(file))
					File.Delete(file);
		}

		public string[] Fields
		{
			get
			{
				// Lists _members keys only, so a file field shows up only after GetBytes has
				// loaded it.
				List<string> list = new List<string>();

				foreach (string key in _members.Keys)
					list.Add(key);

				return list.ToArray();
			}
		}

		public void Send(Stream stream)
		{
			// Total file size picks the buffer: up to 10,000,000 bytes uses a MemoryStream,
			// anything larger uses the temp file.
			long size = 0;

			foreach (KeyValuePair<string, string> pair in fieldFiles)
				size += new FileInfo(pair.Value).Length;

			string temp_filename = Path.GetTempFileName();

			Stream ms = (size <= 10000000) ? (Stream) new MemoryStream() : (Stream) File.Open(temp_filename, FileMode.OpenOrCreate, FileAccess.ReadWrite);

			try
			{
				using (ms)
				{
					WriteToStream(ms);

					// ms.Length is a long, so this gives eight bytes; only the first four are
					// written below, which on a little-endian machine are the low 32 bits.
					byte[] lenbuf = BitConverter.GetBytes(ms.Length);

					EventStream es = stream as EventStream;

					// An EventStream is given the full size including the prefix, so a 96-byte
					// body gives 100.
					if (es != null)
						es.TotalLength = BitConverter.ToInt32(lenbuf, 0) + 4;

					stream.Write(lenbuf, 0, 4);

					ms.Seek(0, SeekOrigin.Begin);

					byte[] buf = new byte[4096];
					int read;

					while ((read = ms.Read(buf, 0, buf.Length)) > 0)
						stream.Write(buf, 0, read);
				}
			}
			finally
			{
				// Clear runs even when writing fails, so after Send the message holds no values
				// and marked files are deleted.
				Clear();

				if (File.Exists(temp_filename))
					File.Delete(temp_filename);
			}
		}

		static void LayString(Stream ms, string value)
		{
			// Null goes out as length -1 with no bytes, which LiftString turns back into null; an
			// empty string is length 0.
			if (value == null)
			{
				LayInteger(ms, -1);

				return;
			}

			byte[] buffer = System.Text.Encoding.UTF8.GetBytes(value);

			LayInteger(ms, buffer.Length);

			ms.Write(buffer, 0, buffer.Length);
		}

		static void LayInteger(Stream ms, int value)
		{
			byte[] buffer = BitConverter.GetBytes(value);

			ms.Write(buffer, 0, buffer.Length);
		}

		/// <summary>
		/// These numbers are the type byte on the wire and must match between WriteToStream and
		/// MessageParser.
		/// </summary>
		internal enum FieldType
		{
			Unknown	  = 0,
			Integer   = 1,
			Boolean	  = 2,
			Long	  = 3,
			String	  = 4,
			Double	  = 5,
			DateTime  = 6,
			ByteArray = 7,
		}

		/// <summary>
		/// Each field is one type byte, the key as a string, then the value: int 4 bytes, bool 1,
		/// long, double and DateTime 8, and a byte array as a 4-byte length followed by the bytes.
		/// </summary>
		void WriteToStream(Stream ms)
		{
			LayString(ms, Name);

			// The count includes file fields, which are written after the in-memory fields.
			LayInteger(ms, _members.Count + fieldFiles.Count);

			foreach (KeyValuePair<string, object> pair in _members)
			{
				FieldType fieldType;

				if (pair.Value is string)
				{
					fieldType = FieldType.String;

					ms.WriteByte((byte) fieldType);

					LayString(ms, pair.Key);

					LayString(ms, pair.Value as string);

				}

				else if (pair.Value is int)
				{
					fieldType = FieldType.Integer;

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					LayInteger(ms, (int)pair.Value);
				}

				else if (pair.Value is bool)
				{
					fieldType = FieldType.Boolean;

					byte[] buffer = BitConverter.GetBytes((bool) pair.Value);

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					ms.Write(buffer, 0, buffer.Length);

				}

				else if (pair.Value is long)
				{
					fieldType = FieldType.Long;

					byte[] buffer = BitConverter.GetBytes((long)pair.Value);

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					ms.Write(buffer, 0, buffer.Length);

				}

				else if (pair.Value is double)
				{
					fieldType = FieldType.Double;

					byte[] buffer = BitConverter.GetBytes((double)pair.Value);

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					ms.Write(buffer, 0, buffer.Length);

				}

				else if (pair.Value is DateTime)
				{
					fieldType = FieldType.DateTime;

					DateTime t = (DateTime) pair.Value;

					// ToFileTime converts to UTC; the parser's FromFileTime returns local time.
					byte[] buffer = BitConverter.GetBytes(t.ToFileTime());

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					ms.Write(buffer, 0, buffer.Length);

				}

				else if (pair.Value is byte[])
				{
					fieldType = FieldType.ByteArray;

					byte[] source = (byte[]) pair.Value;

					byte[] lenbuf = BitConverter.GetBytes(source.Length);

					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					ms.Write(lenbuf, 0, lenbuf.Length);
					ms.Write(source, 0, source.Length);
				}

				else if (pair.Value == null)
				{
					// Special case: null values are transmitted as null strings.

					fieldType = FieldType.String;

					// A null value is written as a String field of length -1, so the receiver
					// stores a null string.
					ms.WriteByte((byte)fieldType);

					LayString(ms, pair.Key);

					LayString(ms, null);

				}

				else
				{
					throw new System.ArgumentException();
				}

			}

			foreach (KeyValuePair<string, string> pair in fieldFiles)
			{
				// The length written is the file size cast to int, and the content is then copied
				// 32768 bytes at a time.
				byte[] lenbuf = BitConverter.GetBytes((int) new FileInfo(pair.Value).Length);

				ms.WriteByte((byte)FieldType.ByteArray);

				LayString(ms, pair.Key);

				ms.Write(lenbuf, 0, lenbuf.Length);

				using (FileStream fs = File.Open(pair.Value, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				{
					byte[] buffer = new byte[32768];
					int count;

					while ((count = fs.Read(buffer, 0, buffer.Length)) > 0)
						ms.Write(buffer, 0, count);
				}
			}
		}

		public static ProtocolMessage FromStream(Stream stream)
		{
			MessageParser parser = new MessageParser(stream);

			return parser.Message;
		}

		class MessageParser
		{
			int readCount;
			readonly int maxLength = int.MaxValue;
			readonly ProtocolMessage pm = new ProtocolMessage();

			internal MessageParser(Stream stream)
			{
				// This read happens while maxLength is still int.MaxValue and adds the 4 prefix
				// bytes to readCount.
				int declaredLength = LiftInteger(stream);

				// The upper bound keeps declaredLength + 4 from overflowing.
				if (declaredLength < 0 || declaredLength > int.MaxValue - 4)
					throw new Exception("Invalid message data lengths");

				// For a declared length of 100, maxLength is 104 and readCount is already 4,
				// leaving exactly 100 bytes for the body.
				maxLength = declaredLength + 4;

				EventStream es = stream as EventStream;

				if (es != null)
					es.TotalLength = maxLength;

				pm.Name = LiftString(stream);

				int count = LiftInteger(stream);

				string str;
				byte[] buffer;

				// Lift key-value pairs
				for (int i = 0; i < count; i++)
				{
					// An unknown type byte reaches the default case and throws ArgumentException.
					FieldType fieldType = (FieldType)StreamRead(stream, 1)[0];

					string fieldName = LiftString(stream);

					switch (fieldType)
					{
						case FieldType.String:
							str = LiftString(stream);

							pm.Add(fieldName, str);
							break;
						case FieldType.Boolean:
							bool b = LiftBoolean(stream);

							pm.Add(fieldName, b);
							break;
						case FieldType.Integer:
							int n = LiftInteger(stream);

							pm.Add(fieldName, n);
							break;
						case FieldType.Long:
							long l = LiftLong(stream);

							pm.Add(fieldName, l);
							break;
						case FieldType.Double:
							double d = LiftDouble(stream);

							pm.Add(fieldName, d);
							break;
						case FieldType.DateTime:
							DateTime t = DateTime.FromFileTime(LiftLong(stream));

							pm.Add(fieldName, t);
							break;
						case FieldType.ByteArray:
							int length = LiftInteger(stream);

							buffer = StreamRead(stream, length);

							pm.Add(fieldName, buffer);
							break;
						default:
							throw new System.ArgumentException();
					}
				}
			}

			internal ProtocolMessage Message
			{
				get
				{
					return pm;
				}
			}

			private int LiftInteger(Stream ms)
			{
				return BitConverter.ToInt32(StreamRead(ms, 4), 0);
			}

			private bool LiftBoolean(Stream ms)
			{
				return BitConverter.ToBoolean(StreamRead(ms, 1), 0);
			}

			private long LiftLong(Stream ms)
			{
				return BitConverter.ToInt64(StreamRead(ms, 8), 0);
			}

			private double LiftDouble(Stream ms)
			{
				return BitConverter.ToDouble(StreamRead(ms, 8), 0);
			}

			private string LiftString(Stream ms)
			{
				int len = LiftInteger(ms);

				if (len == -1)
					return null;

				if (len == 0)
					return "";

				return System.Text.Encoding.UTF8.GetString(StreamRead(ms, len), 0, len);
			}

			byte[] StreamRead(Stream stream, int length)
			{
				// Every read must fit in what remains of the declared message, so an oversized or
				// negative field length throws before anything is allocated.
				if (length < 0 || length > maxLength - readCount)
					throw new Exception("Invalid message data lengths");

				readCount += length;

				// Buffer grows with the data actually received rather than the declared length
				int chunkLength = Math.Min(length, 81920);

				using (MemoryStream received = new MemoryStream(chunkLength))
				{
					byte[] chunk = new byte[chunkLength];

					int count = length;

					while (count > 0)
					{
						// Read may return fewer bytes than requested, so the loop repeats until
						// count reaches zero.
						int read = stream.Read(chunk, 0, Math.Min(count, chunk.Length));

						if (read == 0)  // EOF before the declared length was received
							throw new EndOfStreamException("Invalid message data lengths");

						received.Write(chunk, 0, read);

						count -= read;  // decrement length left to read
					}

					return received.ToArray();
				}
			}
		}
	}
}
