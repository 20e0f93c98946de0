/*
 * Decodes one framed message from a stream into a ProtocolMessage and verifies a 64-bit CRC.
 * ParseMessage expects this layout: four 0xff start bytes, two zero bytes, a header (2-byte
 * version text, 6-byte sender id, 6-byte destination id, six timestamp bytes, 4-byte message id),
 * a 4-byte element count, then elements, each a 2-byte tag, a 4-byte length and the value. After
 * the elements come an 8-byte CRC and the end mark ff ff ff fe. Every byte from the zero bytes
 * through the last element value feeds the instance's FastCRC, which GetFooter compares with the
 * transmitted value. Multi-byte integers are big-endian, and any short read raises
 * ParserException.
 */
namespace TorriBex.Messaging.RalleTix2
{
    using System;
    using System.Collections.Generic;

    using System.Diagnostics;
    using System.Diagnostics.CodeAnalysis;
    using System.Net;

    using System.Text;
    using System.IO;
    using System.Threading;

    using TorriBex.Cryptography;
    using TorriBex.Net;

    /// <summary>
    /// RalleTix message parser
    /// </summary>
    public class RalleTix2Parser
    {
        /// <summary>
        /// Process-wide switch for ReadByteArray: true reads whole blocks with Stream.Read, false
        /// reads one byte at a time. Both fill the array with the same bytes and feed the CRC the
        /// same bytes.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1802:UseLiteralsWhereAppropriate", Scope = "field", MessageId = "TorriBex.Messaging.RalleTix2.RalleTix2Parser.ReadBytesFast", Justification = "Might differ when performance optimizations are applied...")]
        public static bool ReadBytesFast = true;

        /// <summary>
        /// Milliseconds since last activity on stream
        /// </summary>
        private int millisecondsSinceLastActivity = 0;

        /// <summary>
        /// Fast 64-bit CRC using lookup table.
        /// </summary>
        private FastCRC crc;

        #region Events
        /// <summary>
        /// Event to listen to status changes
        /// </summary>
        public event StatusCallback ReportStatus;
        #endregion
        
        /// <summary>
        /// Each instance gets its own FastCRC, which accumulates across one whole message. For that
        /// reason the static Parse overloads create a fresh parser for every message.
        /// </summary>
        protected RalleTix2Parser()
            : base()
        {
            this.crc = new FastCRC();
        }

        public static ProtocolMessage Parse(Stream stream)
        {
            if(stream==null)
            {
                throw new ArgumentNullException(TorriBex.Properties.Resource.DataNullException);
            }

            // A new parser per call means the CRC starts empty for each message.
            var parser = new RalleTix2Parser();
            return parser.ParseMessage(stream);
        }

        /// <summary>
        /// Parse message
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="callback"></param>
        /// <returns></returns>
        public static ProtocolMessage Parse(Stream stream, StatusCallback callback)
        {
            if(stream==null)
            {
                throw new ArgumentNullException(TorriBex.Properties.Resource.DataNullException);
            }

            var parser = new RalleTix2Parser();
            // The callback receives the status reports raised while this one message is parsed.
            parser.ReportStatus += callback;

            try
            {
                return parser.ParseMessage(stream);
            }
            finally
            {
                parser.ReportStatus += callback;
            }
        }

        /// <summary>
        /// Parse a protocol message from a stream.
        /// </summary>
        /// <remarks>
        /// The Stream is expected to be aligned on a the message start sequence.
        /// </remarks>
        /// <param name="stream">Active stram to be parsed for message</param>
        /// <returns>
        /// A parsed Protocol Message.
        /// </returns>
        /// <exception cref="ParserException">
        /// Thrown in case the data stream does not follow the specification.
        /// </exception>
        [SuppressMessage("Microsoft.Performance", "CA1809:AvoidExcessiveLocals", Justification="Code is sufficiently split up by local functions")]
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        public virtual ProtocolMessage ParseMessage(Stream stream) 
        {
            // ReadByte returns -1 at end of stream, which also fails the 0xff test, so an empty or
            // truncated stream raises ParserException here. The start bytes are not included in
            // the CRC.
            int data = stream.ReadByte();

            if (data != 0xff)
            {
                Trace.WriteLine(string.Format("Invalid byte value 1: 0x{0:X2}", data));
                throw new ParserException(TorriBex.Properties.Resource.MessageStartInvalidException);
            }

            data = stream.ReadByte();
            if (data != 0xff)
            {
                Trace.WriteLine(string.Format("Invalid byte value 2: 0x{0:X2}", data));
                throw new ParserException(TorriBex.Properties.Resource.MessageStartInvalidException);
            }

            data = stream.ReadByte();
            if (data != 0xff)
            {
                Trace.WriteLine(string.Format("Invalid byte value 3: 0x{0:X2}", data));
                throw new ParserException(TorriBex.Properties.Resource.MessageStartInvalidException);
            }

            data = stream.ReadByte();
            if (data != 0xff)
            {
                Trace.WriteLine(string.Format("Invalid byte value 4: 0x{0:X2}", data));
                throw new ParserException(TorriBex.Properties.Resource.MessageStartInvalidException);
            }

            // End of stream gives -1, which the byte cast turns into 0xff; that fails the zero
            // check, so truncation is still caught. The CRC starts with these two bytes.
            byte versionData = (byte)stream.ReadByte();
            this.crc.PutByte(versionData);

            if (versionData != 0)
            {
                Trace.WriteLine(string.Format("Invalid version value 1: 0x{0:X2}", versionData));
                throw new ParserException(TorriBex.Properties.Resource.MessageFormatInvalidException);
            }

            versionData = (byte)stream.ReadByte();
            this.crc.PutByte(versionData);

            if (versionData != 0)
            {
                Trace.WriteLine(string.Format("Invalid version value 2: 0x{0:X2}", versionData));
                throw new ParserException(TorriBex.Properties.Resource.MessageFormatInvalidException);
            }

            ProtocolMessage message = new ProtocolMessage();
            // Fills version, sender, destination, timestamp and message id, and adds each of their
            // bytes to the CRC.
            this.GetHeader(stream, message);
            this.RaiseReportStatus("Read Header");


            // A count of zero or less reads no elements and goes straight to the footer.
            int dataElements = ReadInt32(stream, this.crc);
            for (int i = 0; i < dataElements; i++)
            {
                var element = this.GetDataElement(stream);
                message.DataElements.Add(element);
                this.RaiseReportStatus("Read Element " + element.Tag);
            }

            // Must come after all elements, because the CRC it checks covers every byte fed to it
            // up to this point.
            this.GetFooter(stream, message);

            // Positions 0 to 2 must be 0xff and position 3 must be 0xfe; a mismatch or end of
            // stream raises ParserException.
            for (int i = 0; i < 4; i++)
            {
                if (i == 3)
                {
                    if (stream.ReadByte() != 0xfe)
                    {
                        Trace.WriteLine("Invalid end mark value:");
                        throw new ParserException(TorriBex.Properties.Resource.MessageEndInvalidException);
                    }
                }
                else if (stream.ReadByte() != 0xff)
                {
                    Trace.WriteLine("Invalid end mark value:");
                    throw new ParserException(TorriBex.Properties.Resource.MessageEndInvalidException);
                }
            }

            return message;
        }

        /// <summary>
        /// Reads all filled data elements from Stream
        /// </summary>
        /// <param name="stream"></param>
        /// <exception cref="ArgumentNullException">Thrown if stream is null.</exception>
        /// <returns>ProtocolData list</returns>
        public static IList<ProtocolData> GetDataElements(Stream stream)
        {
            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }

            var dataElements = new List<ProtocolData>();
            
            // Reads a bare count-plus-elements block with the same element layout, but with no
            // start or end marks and no CRC, hence the null CRC arguments.
            int dataElementCount = ReadInt32(stream, null);
            for (int i = 0; i < dataElementCount; i++)
            {
                var element = new ProtocolData();
                element.Tag = (ushort)ReadInt16(stream, null);
                var elementLength = ReadInt32(stream, null);
                element.Value = ReadElementValue(stream, elementLength, null);

                dataElements.Add(element);
            }

            return dataElements;
        }

        /// <summary>
        /// Reads all filled data elements from stream
        /// </summary>
        /// <param name="data"></param>
        public static IList<ProtocolData> GetDataElements(byte[] data)
        {
            if (data == null){
                throw new ArgumentNullException("data");
            }

            // Parses the array through the stream overload; the MemoryStream is disposed once the
            // list is built.
            using (MemoryStream stream = new MemoryStream(data))
            {
                return GetDataElements(stream);
            }
        }

        /// <summary>
        /// Recieve message
        /// </summary>
        /// <param name="messageBytes"></param>
        /// <returns></returns>
        public static ProtocolMessage Parse(byte[] messageBytes)
        {
            // A null array makes the MemoryStream constructor throw ArgumentNullException before
            // any parsing starts.
            using (MemoryStream stream = new MemoryStream(messageBytes))
            {
                return Parse(stream);
            }
        }

        /// <summary>
        /// Read byte array and update the CRC.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="data"></param>
        /// <param name="length"></param>
        /// <param name="crc"></param>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        [DebuggerNonUserCode]
        protected static void ReadByteArray(Stream stream, byte[] data, int length, FastCRC crc)
        {
            if (ReadBytesFast)
            {
                int readIndex = 0;
                int readLength = 0;
                while (readIndex < length)
                {
                    //stream reads sometimes do not read all of the requested bytes, so do a
                    //little reading loop
                    readLength = stream.Read(data, readIndex, length - readIndex);
                    // Stream.Read returns 0 only at end of stream. Throwing here prevents an
                    // endless loop when the stream ends before length bytes have arrived.
                    if (readLength <= 0)
                    {
                        throw new ParserException(TorriBex.Properties.Resource.MessageLengthInvalidException);
                    }

                    // Partial reads are added up. For example, with length 6 a first Read of 4
                    // bytes leads to a second Read of 2 bytes into index 4.
                    readIndex += readLength;
                }

                if (crc != null)
                {
                    // The CRC is fed only after the full array has arrived.
                    crc.PutBytes(data, 0, length);
                }
            }
            else 
            {
                // The byte-at-a-time path updates the CRC and stores each byte as it is read; -1
                // means the stream ended early.
                int i = 0;
                int j;
                for (; i < length; i++)
                {
                    j = stream.ReadByte();

                    if (j < 0)
                    {
                        throw new ParserException(TorriBex.Properties.Resource.MessageLengthInvalidException);
                    }

                    if (crc != null)
                    {
                        crc.PutByte((byte)j);
                    }

                    data[i] = (byte)j;
                }
            }
        }
        /// <summary>
        /// Read an element value of the given length, growing the buffer only as data arrives.
        /// </summary>
        private static byte[] ReadElementValue(Stream stream, int length, FastCRC crc)
        {
            // A negative length, such as a length field with its top bit set, is rejected before
            // any allocation.
            if (length < 0)
            {
                throw new ParserException(TorriBex.Properties.Resource.MessageLengthInvalidException);
            }

            const int chunkSize = 81920;
            // Values of up to chunkSize bytes are read into one array of exactly that size; a zero
            // length returns an empty array without touching the stream.
            if (length <= chunkSize)
            {
                var value = new byte[length];
                if (length > 0)
                {
                    ReadByteArray(stream, value, length, crc);
                }

                return value;
            }

            // Larger values are collected chunk by chunk, so memory grows only as bytes actually
            // arrive, and a false huge length fails at end of stream rather than at allocation.
            // For example, length 200000 is read as 81920, 81920 and 36160 bytes.
            using (var buffer = new MemoryStream())
            {
                var chunk = new byte[chunkSize];
                int remaining = length;
                while (remaining > 0)
                {
                    int count = Math.Min(remaining, chunkSize);
                    ReadByteArray(stream, chunk, count, crc);
                    buffer.Write(chunk, 0, count);
                    remaining -= count;
                }

                return buffer.ToArray();
            }
        }

        /// <summary>
        /// Read 2 bytes and convert from network to host byte order.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="crc"></param>
        /// <returns></returns>
        [DebuggerNonUserCode]
        protected static short ReadInt16(Stream stream, FastCRC crc)
        {
            byte[] data = new byte[2];
            ReadByteArray(stream, data, data.Length, crc);
            // BitConverter uses machine byte order, and NetworkToHostOrder swaps it back to
            // big-endian where needed, so bytes 01 02 give 258. Callers cast the signed short back
            // to ushort, so bytes ff fe come out as tag 65534.
            return IPAddress.NetworkToHostOrder((short)BitConverter.ToUInt16(data, 0));
        }

        /// <summary>
        /// Read 4 bytes and convert from network to host byte order.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="crc"></param>
        /// <returns></returns>
        [DebuggerNonUserCode]
        protected static int ReadInt32(Stream stream, FastCRC crc)
        {
            byte[] data = new byte[4];
            ReadByteArray(stream, data, data.Length, crc);
            // For example, bytes 00 00 01 02 give 258 whatever the machine's byte order.
            return IPAddress.NetworkToHostOrder(BitConverter.ToInt32(data, 0));
        }

        /// <summary>
        /// Read 8 bytes and convert from network to host byte order.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="crc"></param>
        /// <returns></returns>
        [DebuggerNonUserCode]
        protected static Int64 ReadInt64(Stream stream, FastCRC crc)
        {
            byte[] data = new byte[8];
            ReadByteArray(stream, data, data.Length, crc);
            // The eight bytes are read most significant first, like the narrower readers.
            return IPAddress.NetworkToHostOrder(BitConverter.ToInt64(data, 0));
        }

        /// <summary>
        /// Read a byte from the stream and update the CRC if non-null.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="crc"></param>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations", Justification="To be fixed...")]
        [DebuggerNonUserCode]
        protected static byte ReadByte(Stream stream, FastCRC crc)
        {
            int nextByte = stream.ReadByte();
            // End of stream raises ParserException here instead of returning a sentinel value.
            if (nextByte < 0)
            {
                throw new ParserException(TorriBex.Properties.Resource.MessageLengthInvalidException);
            }

            if (crc != null)
            {
                crc.PutByte((byte)nextByte);
            }

            return (byte)nextByte;
        }

        /// <summary>
        /// Get Header from stream and fills message
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="message"></param>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations"), SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations", Justification="To be fixed...")]
        private void GetHeader(Stream stream, ProtocolMessage message)
        {
            Interlocked.Exchange(ref this.millisecondsSinceLastActivity, 0);

            byte[] versionMajor;
            
            //Read version
            versionMajor = new byte[16];
            // Only the first 2 bytes of the 16-byte buffer are filled and decoded as UTF-8 text.
            ReadByteArray(stream, versionMajor, 2, this.crc);
            message.Version = Encoding.UTF8.GetString(versionMajor, 0, 2);


            //Read sender ID data
            byte[] senderId = new byte[6];
            ReadByteArray(stream, senderId, 6, this.crc);
            message.SenderId = new MacAddress(senderId);
            // A sender id of six zero bytes is rejected; the destination id below has no such
            // check.
            if (message.SenderId[0] == 0 && message.SenderId[1] == 0 && message.SenderId[2] == 0 && message.SenderId[3] == 0 && message.SenderId[4] == 0 && message.SenderId[5] == 0)
            {
                throw new ParserException(TorriBex.Properties.Resource.SenderIDInvalidException);
            }

            //Read receiver ID data
            byte[] receiverId = new byte[6];
            ReadByteArray(stream, receiverId, 6, this.crc);
            message.DestinationId = new MacAddress(receiverId);
            
            //Read Timestamp
            var year = 2000;
            // The year is 2000 plus one byte, so it can only fall in the range 2000 to 2255.
            year += ReadByte(stream, this.crc);
            var month = ReadByte(stream, this.crc);
            var day = ReadByte(stream, this.crc);
            var hour = ReadByte(stream, this.crc);
            var minute = ReadByte(stream, this.crc);
            var second = ReadByte(stream, this.crc);

            // Out-of-range parts, such as a month byte of 13 or day 31 in a 30-day month, make the
            // DateTime constructor throw. That error is reported as a timestamp ParserException.
            try
            {
                message.Timestamp = new DateTime(year, month, day, hour, minute, second, DateTimeKind.Utc);
            }
            catch
            {
                throw new ParserException(TorriBex.Properties.Resource.TimestampInvalidException);
            }

            // Read as a signed int and reinterpreted as uint, so bytes ff ff ff ff give
            // 4294967295.
            message.MessageId = (uint)ReadInt32(stream, this.crc);      
        }

        /// <summary>
        /// Get Footer from stream and fills message.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="message"></param>
        private void GetFooter(Stream stream, ProtocolMessage message)
        {
            if (message == null)
            {
                throw new ArgumentNullException("message");
            }

            if (this.crc == null)
            {
                throw new ArgumentNullException("crc");
            }

            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }

            Interlocked.Exchange(ref this.millisecondsSinceLastActivity, 0);

            // Read with a null CRC so the checksum bytes are not fed into the value they are
            // checked against.
            ulong footerCRC = (ulong)ReadInt64(stream, null);
            // Done yields the checksum of every byte fed in since the two zero bytes; any mismatch
            // raises ParserException.
            ulong deterCRC = this.crc.Done();

            if (footerCRC != deterCRC)
            {
                throw new ParserException(TorriBex.Properties.Resource.CRCInvalidException);
            }
        }

        /// <summary>
        /// Given a status message, report the status to the listeners...
        /// </summary>
        /// <param name="message"></param>
        protected void RaiseReportStatus(string message)
        {
            // Copying the delegate to a local keeps a listener that unsubscribes between the null
            // check and the call from causing a null invocation.
            var reportStatus = this.ReportStatus;
            if (reportStatus != null)
            {
                reportStatus(new RalleTix2ParserStatus(message));
            }
        }

        /// <summary>
        /// Read a data element from the stream and update the CRC.
        /// </summary>
        /// <param name="stream"></param>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        private ProtocolData GetDataElement(Stream stream)
        {
            Interlocked.Exchange(ref this.millisecondsSinceLastActivity, 0);

            ProtocolData element = new ProtocolData();

            // Tag and length bytes go into the CRC as well as the value bytes.
            element.Tag = (ushort)ReadInt16(stream, this.crc);
            
            int length = ReadInt32(stream, this.crc);

            // For values longer than 1000 bytes, a status with an empty message is raised before
            // the value is read.
            if(length > 1000)
            {
                // We have a big protocol data element...
                // Use this chance to cause some HMI output ;-)
                RaiseReportStatus(string.Empty);            
            }

            // Negative lengths and early end of stream raise ParserException inside
            // ReadElementValue.
            element.Value = ReadElementValue(stream, length, this.crc);
            return element;
        }
    }
}
