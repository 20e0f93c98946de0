/*
 * Serializes a ProtocolMessage into the RalleTix v2 byte frame: a four-byte start marker, two zero
 * version bytes, a 24-byte header, a big-endian element count, the tagged elements, an eight-byte
 * checksum and a four-byte end marker. Each byte between the markers is fed to the writer's CRC as
 * it is written, and WriteFooter emits the accumulated value, so the steps must run in that order
 * on one instance. The static Write methods create a fresh writer per message, which keeps one
 * message's checksum state out of the next. Nested set elements recurse through WriteDataElements
 * and share the same CRC.
 */
using System;
using System.IO;
using System.Net;
using TorriBex.Cryptography;
using TorriBex.Properties;
using TorriBex.Utility;
using System.Collections.Generic;

namespace TorriBex.Messaging.RalleTix2
{
    /// <summary>
    /// Encoder for the RalleTix v2
    /// </summary>
    public class RalleTix2Writer
    {
        #region Public Members

        /// <summary>
        /// Running checksum fed by every write step; the static entry points build a new writer,
        /// and so a new CRC, for each message or list they encode.
        /// </summary>
        private CRC crc;

        protected RalleTix2Writer()
        {
            crc = new FastCRC();
        }

        /// <summary>
        /// Rejects a null stream or message and a sender ID that is not exactly six bytes, since
        /// the header copies exactly six bytes from it; then encodes the whole frame and flushes
        /// the stream.
        /// </summary>
        public static void Write(Stream stream, ProtocolMessage message)
        {
            if (stream == null)
                throw new ArgumentNullException("stream", Resource.StreamNullException);

            if (message == null)
                throw new ArgumentNullException("message");

            if (message.SenderId == null || message.SenderId.Length != 6)
                throw new ArgumentException(Resource.SenderIDInvalidException);

            var writer = new RalleTix2Writer();
            writer.WriteMessage(stream, message);
            stream.Flush();
        }

        #endregion

        #region Protected Functions

        /// <summary>
        /// The start and end markers are written but never added to the CRC, so the checksum covers
        /// only version, header and elements. Example: a message with an empty element list gives 4
        /// + 2 + 24 + 4 + 8 + 4 = 46 bytes.
        /// </summary>
        protected virtual void WriteMessage(Stream stream, ProtocolMessage message)
        {
            // Start of Message
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFF);
            WriteVersion(stream);
            WriteHeader(stream, message);
            WriteDataElements(stream, message.DataElements);
            // Must follow every other checksummed write, because the footer reads the CRC
            // accumulated so far.
            WriteFooter(stream, message);
            // End of Message
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFF);
            stream.WriteByte(0xFE);
        }
        #endregion

        #region Private Functions

        /// <summary>
        /// Writes the footer.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="message">The message.</param>
        /// <exception cref="ArgumentNullException">
        /// data
        /// or
        /// message
        /// or
        /// crc
        /// </exception>
        private void WriteFooter(Stream data, ProtocolMessage message)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            if (message == null)
                throw new ArgumentNullException("message");

            if (crc == null)
                throw new ArgumentNullException("crc");
            
            byte[] buffer;
            ulong crcValue = crc.Done();
            // HostToNetworkOrder followed by GetBytes yields big-endian bytes on any host; the
            // 64-bit checksum fills all eight bytes.
            buffer = BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)crcValue)); //> CRC 
                                                                                          //> Because data is not 16bit-algined -> Network-Format
            data.Write(buffer, 0, 8);
        }

        /// <summary>
        /// Encodes a list on its own with a separate writer, so the checksum it accumulates is
        /// discarded and only the count and element bytes are returned.
        /// </summary>
        internal static byte[] WriteDataElements(ICollection<ProtocolData> list)
        {
            if (list == null)
                throw new ArgumentNullException("message");

            using (var ms = new MemoryStream())
            {
                var writer = new RalleTix2Writer();
                writer.WriteDataElements(ms, list);
                return ms.ToArray();
            }
        }
        
        /// <summary>
        /// Writes a four-byte big-endian count and then each element; it runs for the top-level
        /// list and again for every nested set, so each set carries its own count. Example: three
        /// items give count bytes 00 00 00 03.
        /// </summary>
        public void WriteDataElements(Stream dataStream, ICollection<ProtocolData> list)
        {
            if (dataStream == null)
                throw new ArgumentNullException("dataStream");

            if (list == null)
                throw new ArgumentNullException("list");

            if (crc == null)
                throw new ArgumentNullException("crc");
            
            //item count
            byte[] buffer = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(list.Count)); //> Because data is not 16-bit-algined ->  Network-Format
            dataStream.Write(buffer, 0, 4);
            crc.PutBytes(buffer, 0, 4);

            //item tag and length
            foreach (var dataItem in list)
            {
                WriteElement(dataStream, dataItem);
            }
        }

        /// <summary>
        /// Each element is a two-byte tag, a four-byte length and, only when the length is
        /// positive, the value; a zero or negative length writes no value bytes.
        /// </summary>
        private void WriteElement(Stream dataStream, ProtocolData item)
        {
            byte[] buffer;

            //item tag
            buffer = BitConverter.GetBytes((UInt16)IPAddress.HostToNetworkOrder(unchecked((short)item.Tag)));
            dataStream.Write(buffer, 0, 2);
            crc.PutBytes(buffer, 0, 2);

            //item length
            var length = (int)item.CalculateLength();
            buffer = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(length));
            dataStream.Write(buffer, 0, 4);
            crc.PutBytes(buffer, 0, 4);

            //item value
            if (length > 0)
            {
                var streamData = item as ProtocolStreamData;
                var setData = item as ProtocolSetData;
                if (streamData != null)
                {
                    long streamStart = 0;
                    // A seekable stream is written from its start whatever its current position,
                    // and the position is restored afterwards; a non-seekable stream is copied
                    // from wherever it stands.
                    if (streamData.Stream.CanSeek)
                    {
                        streamStart = streamData.Stream.Position;
                        streamData.Stream.Seek(0, SeekOrigin.Begin);
                    }

                    // The callback feeds each copied chunk to the CRC, so stream payloads are
                    // checksummed without being buffered whole.
                    AsyncStreamCopier.CopyStream(streamData.Stream, dataStream,
                        (chunk, chunkLength) =>
                        {
                            crc.PutBytes(chunk, 0, chunkLength);
                        });

                    if (streamData.Stream.CanSeek)
                        streamData.Stream.Position = streamStart;                   
                }
                else if (setData != null)
                {
                    // Set elements are encoded as a counted list of child elements, recursing with
                    // this writer's CRC.
                    WriteDataElements(dataStream, setData.DataElements);
                }
                else
                {
                    // Plain elements write the first length bytes of Value.
                    dataStream.Write(item.Value, 0, length);
                    crc.PutBytes(item.Value);
                }
            }
        }

        /// <summary>
        /// The header is 24 bytes, all checksummed: two version characters, six-byte sender ID,
        /// six-byte destination ID, six one-byte time fields and a four-byte big-endian message ID.
        /// </summary>
        private void WriteHeader(Stream data, ProtocolMessage message)
        {
            var buffer8 = new byte[8];

            // Encodes the first two characters of Version; a Version shorter than two characters
            // makes GetBytes throw.
            System.Text.Encoding.UTF8.GetBytes(message.Version, 0, 2, buffer8, 0);
            data.Write(buffer8, 0, 2);
            crc.PutBytes(buffer8, 0, 2);

            //sender and destination IDs
            data.Write((byte[])message.SenderId, 0, 6);
            crc.PutBytes((byte[])message.SenderId, 0, 6);
            data.Write((byte[])message.DestinationId, 0, 6);
            crc.PutBytes((byte[])message.DestinationId, 0, 6);

            DateTime time = message.Timestamp;
            // The year is stored as an offset from 2000 and the other fields as-is, so 2024-03-15
            // 10:20:30 becomes bytes 18 03 0F 0A 14 1E.
            var timeByte = (byte)(time.Year - 2000);
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);
            timeByte = (byte)time.Month;
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);
            timeByte = (byte)time.Day;
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);
            timeByte = (byte)time.Hour;
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);
            timeByte = (byte)time.Minute;
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);
            timeByte = (byte)time.Second;
            data.WriteByte(timeByte);
            crc.PutByte(timeByte);

            // Only the low 32 bits of MessageId are written, big-endian.
            buffer8 = BitConverter.GetBytes(
                IPAddress.HostToNetworkOrder(unchecked((int)message.MessageId)));// Because data is 
                                                                                 // not 16-bit-algined
                                                                                 // -> Network-Format
            data.Write(buffer8, 0, 4);
            crc.PutBytes(buffer8, 0, 4);
        }

        /// <summary>
        /// Two zero bytes written ahead of the header and included in the checksum.
        /// </summary>
        private void WriteVersion(Stream stream)
        {
            stream.WriteByte(0x00);
            crc.PutByte(0x00);
            stream.WriteByte(0x00);
            crc.PutByte(0x00);
        }

        /// <summary>
        /// Each overload writes one value, multi-byte ones big-endian, and adds its bytes to the
        /// checksum only when addToCrc is set.
        /// </summary>
        public void Write(Stream stream, Byte value, bool addToCrc)
        {
            var buffer = new byte[] {value};
            stream.Write(buffer, 0, 1);
            if (addToCrc)
            {
                crc.PutBytes(buffer, 0, 1);
            }
        }

        public void Write(Stream stream, Int16 value, bool addToCrc)
        {
            var buffer = BitConverter.GetBytes(
                (UInt16)IPAddress.HostToNetworkOrder(unchecked ((short)value)));// Because data is not 16-bit-algined ->  Network-Format
            stream.Write(buffer, 0, 2);
            if (addToCrc)
            {
                crc.PutBytes(buffer, 0, 2);
            }
        }

        public void Write(Stream stream, Int32 value, bool addToCrc)
        {
            var buffer = BitConverter.GetBytes((UInt32) IPAddress.HostToNetworkOrder(value));// Because data is not 16-bit-algined ->  Network-Format
            stream.Write(buffer, 0, 4);
            if (addToCrc)
            {
                crc.PutBytes(buffer, 0, 4);
            }
        }

        /// <summary>
        /// Returns the complete frame as a byte array by encoding into a memory stream.
        /// </summary>
        public static Byte[] Write(ProtocolMessage message)
        {
            if (message == null)
                throw new ArgumentNullException("message");

            using (var ms = new MemoryStream())
            {
                Write(ms, message);
                return ms.ToArray();
            }
        }

        #endregion
    }
}
