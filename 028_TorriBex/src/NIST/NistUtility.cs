using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using TorriBex.Properties;

namespace TorriBex.NIST
{
    internal class NistException : ApplicationException
    {
        public NistException() : base() { }
        public NistException(string message) : base(message) { }
        public NistException(string message, Exception inner) : base(message, inner) { }
    }

    public class NistUtility
    {
        /// <summary>
        /// Gets Data Encoding From Encoding Identifier.
        /// (ISO/IEC 8859-1 (ASCII), UNICODE, ISO/IEC 8859-1 (ASCII), ISO/IEC 8859-1 (ASCII), ISO/IEC 8859-1 (ASCII),
        /// GB 2312, HZ-GB 2312, BIG 5, ISO Latin-5, Windows Latin-5)
        /// </summary>
        /// <param name="encoding">Encoding Identifer.</param>
        /// <returns>Encoding From Identifier.</returns>
        public static Encoding GetDataEncoding(int encoding)
        {
            Encoding dataEncoding = Encoding.UTF8;
            // Unknown identifiers, including zero, keep UTF-8; identifier 4 maps to UTF-8
            // explicitly.
            if (encoding == 0x00000002)
                dataEncoding = Encoding.Unicode;
            else if (encoding == 0x00000004)
                dataEncoding = Encoding.UTF8;
            else if (encoding == 0x00000080)
                dataEncoding = Encoding.GetEncoding("gb2312");
            else if (encoding == 0x00000081)
                dataEncoding = Encoding.GetEncoding("hz-gb-2312");
            else if (encoding == 0x00000082)
                dataEncoding = Encoding.GetEncoding("big5");
            else if (encoding == 0x00000083)
                dataEncoding = Encoding.GetEncoding("iso-8859-9");
            else if (encoding == 0x00000084)
                dataEncoding = Encoding.GetEncoding("windows-1254");
            return dataEncoding;
        }

        /// <summary>
        /// Gets Data Encoding From Encoding Identifier.
        /// (ISO/IEC 8859-1 (ASCII), UNICODE, ISO/IEC 8859-1 (ASCII), ISO/IEC 8859-1 (ASCII), ISO/IEC 8859-1 (ASCII),
        /// GB 2312, HZ-GB 2312, BIG 5, ISO Latin-5, Windows Latin-5)
        /// </summary>
        /// <param name="encoding">Encoding Identifer.</param>
        /// <returns>Encoding From Identifier.</returns>
        public static Encoding GetDataEncoding(string encoding)
        {
            int data = 0;
            // Non-numeric or empty input parses to zero and so yields UTF-8 instead of throwing.
            try { data = int.Parse(encoding); }
            catch { }
            return GetDataEncoding(data);
        }

        /// <summary>
        /// Gets Binary Field Data From Specified Stream and Length.
        /// </summary>
        /// <param name="stream">Specified Stream.</param>
        /// <param name="length">Specified Length.</param>
        /// <returns>Byte Array Contains Field Data.</returns>
        public static byte[] GetBinaryFieldData(Stream stream, int length)
        {
            if (length < 0)
                throw new NistException();
            // With a seekable stream the length is checked against the remaining bytes before
            // allocating, so an oversized length fails before any buffer is created.
            if (stream.CanSeek)
            {
                if (length > stream.Length - stream.Position)
                    throw new NistException();
                byte[] data = new byte[length];
                // A single Read call is relied on to fill the whole buffer on a seekable stream.
                stream.Read(data, 0, data.Length);
                return data;
            }
            using (MemoryStream buffer = new MemoryStream())
            {
                // A non-seekable stream is read in 80 KB chunks so a bogus length cannot allocate
                // a huge buffer before data runs out.
                byte[] chunk = new byte[81920];
                int remaining = length;
                while (remaining > 0)
                {
                    int read = stream.Read(chunk, 0, Math.Min(chunk.Length, remaining));
                    // Running out of data before the requested length throws rather than returning
                    // a short array.
                    if (read <= 0)
                        throw new NistException();
                    buffer.Write(chunk, 0, read);
                    remaining -= read;
                }
                return buffer.ToArray();
            }
        }

        /// <summary>
        /// Gets Field Identifier From Specified Stream.
        /// </summary>
        /// <param name="stream">Specified Stream.</param>
        /// <returns>Field Identifier.</returns>
        public static int GetFieldIdentifier(Stream stream, out string field)
        {
            // The returned count includes the colon, so it adds straight into the record's running
            // byte total.
            int length = 0;
            bool complete = false;
            field = String.Empty;
            while (!complete)
            {
                int data = stream.ReadByte();
                if (data == -1)
                    throw new NistException();

                length++;    // LEN of Field
                // The identifier ends at the first colon; end of stream before it throws.
                if (data == (int)':')
                    complete = true;    // Data Separator Code
                else
                    field += (char)data;
            }
            return length;
        }

        /// <summary>
        /// Gets Field Data From Specified Stream.
        /// </summary>
        /// <param name="stream">Specified Stream.</param>
        /// <param name="eor">Is End of Record.</param>
        /// <returns>Field Data Array.</returns>
        public static int GetFieldData(Stream stream, out bool eor, out byte[] data)
        {
            List<byte> buffer = new List<byte>();
            eor = false;

            bool complete = false;
            int read = 0;
            int total = 0;
            while (!complete)
            {
                read = stream.ReadByte();
                if (read == -1)
                    throw new NistException();

                // The count includes the separator byte; for example "12\x1D" returns 3 with two
                // data bytes.
                total++;    // LEN of Field
                // GS ends one field; FS ends the field and the whole record.
                if (read == (int)'\x1D')
                    complete = true;    // Data Separator Code                
                else if (read == (int)'\x1C')
                {
                    complete = true;
                    eor = true;         // Record Separator Code
                }
                else
                {
                    buffer.Add((byte)read);
                }
            }
            data = buffer.ToArray();
            return total;
        }

        /// <summary>
        /// Gets String From Specified Data Array and Information.
        /// </summary>
        /// <param name="data">Data Array.</param>
        /// <param name="startIndex">Start Index of String.</param>
        /// <param name="length">Length of String.</param>
        /// <param name="encoding">Encoding.</param>
        /// <returns>Specified String.</returns>
        public static string GetStringValue(byte[] data, int startIndex, int length, Encoding encoding)
        {
            string value = String.Empty;
            // IS BASE64 ENCODED ?
            if (length > 2 && data[startIndex] == 0x02 && data[startIndex + 1] == 0x3D)
            {
                try
                {
                    // Decode Data (Base64)
                    int pos = startIndex + 2;
                    // The last byte of the span is dropped as the closing marker; for a length of
                    // 10, seven Base64 bytes are decoded from index startIndex+2.
                    string base64 = Encoding.UTF8.GetString(data, pos, length - (pos - startIndex) - 1);
                    byte[] imageData = Convert.FromBase64String(base64);
                    value = encoding.GetString(imageData, 0, imageData.Length);
                }
                catch
                {
                    // STX=[ID:3]=[BASE64]ETX
                    string dcs = Encoding.UTF8.GetString(data, startIndex + 2, 3);
                    int pos = startIndex + 5;
                    // An optional '=' separator after the identifier is skipped before the Base64
                    // text.
                    if (data[startIndex + 5] == 0x3D)
                            pos = startIndex + 6;
                    string base64 = Encoding.UTF8.GetString(data, pos, length - (pos - startIndex) - 1);
                    byte[] imageData = Convert.FromBase64String(base64);
                    value = GetDataEncoding(dcs).GetString(imageData, 0, imageData.Length);
                }                
            }
            else
                value = Encoding.UTF8.GetString(data, startIndex, length);

            return value;
        }

    }
}
