/*
 * Converts between .NET values and the raw byte payloads of protocol elements. Each Add overload
 * builds an element of the right kind, encodes the value through the matching Set overload,
 * appends it and returns the same collection, so calls can be chained. The As methods decode a
 * payload back. They check for null and the expected byte length first, throwing
 * ArgumentNullException or FormatException. Integers are written in network (big-endian) order,
 * while the year of a DateTime uses BitConverter's host order. A Set and its matching As method
 * must use the same layout.
 */
using System;
using System.Net;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using TorriBex.Messaging.RalleTix2;
using System.IO;

using MacAddress = TorriBex.Net.MacAddress;
using TorriBex.Properties;

namespace TorriBex.Messaging
{
    public static class ProtocolDataExtension
    {
        #region Fluent Interfaces

        /// <summary>
        /// Wraps the children in a ProtocolSetData. Set serializes them with RalleTix2Writer, and
        /// the set's Value setter parses those bytes back. The set's DataElements are therefore
        /// rebuilt from the bytes rather than holding the passed collection.
        /// </summary>
        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, ICollection<ProtocolData> data)
        {
            // A null collection fails here, before any element is built. Every Add overload below
            // has the same check.
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolSetData temp = new ProtocolSetData();
            temp.Tag = tag;
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, Guid data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            // Stored as the 16-byte Guid.ToByteArray form, which is the length AsGuid demands.
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, string data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, Stream data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            // Uses ProtocolStreamData so the payload stays in the stream. The element takes the
            // stream and closes it when disposed.
            ProtocolStreamData temp = new ProtocolStreamData();
            temp.Tag = tag;
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, Int32 data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            // Four big-endian bytes; for example, 258 becomes 00 00 01 02.
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, MacAddress data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, UInt32 data)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            // Goes through the UInt32 Set, which widens to long and so writes eight bytes.
            temp.Set(data);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, byte[] value)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            // The array is stored by reference, so later changes to it change this element's
            // payload.
            temp.Set(value);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, byte value)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            temp.Set(value);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, bool value)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            // One byte: 1 for true, 0 for false.
            temp.Set(value);
            collection.Add(temp);

            return collection;
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection collection, UInt16 tag, DateTime value)
        {
            if (collection == null)
                throw new ArgumentNullException("collection");

            ProtocolData temp = new ProtocolData();
            temp.Tag = tag;
            temp.Set(value);
            collection.Add(temp);

            return collection;
        }

        #endregion

        #region Cast-as-type access

        public static IPAddress AsIPAddress(this ProtocolData data)
        {
            // A null element or payload throws ArgumentNullException from AsString here, outside
            // the try.
            string text = data.AsString();

            try
            {
                // The payload is read as UTF-8 text and parsed as a textual IP address.
                return IPAddress.Parse(text);            
            }
            catch 
            {
                // Any exception from parsing is replaced by a FormatException carrying the
                // resource message.
                throw new FormatException(Resource.DataValueConvertToIPAddressException);
            }
        }

        /// <returns>UTF-8 encoded String</returns>
        public static String AsString(this ProtocolData data)
        {
            return data.AsString(Encoding.UTF8);
        }

        /// <returns>Encoded String</returns>
        public static String AsString(this ProtocolData data, Encoding encoding)
        {
            // A null element and a null payload both report the parameter name "data". An empty
            // payload decodes to an empty string.
            if (data == null || data.Value == null)
                throw new ArgumentNullException("data");

            return encoding.GetString(data.Value, 0, data.Value.Length);
        }

        /// <returns>Collection of SubData</returns>
        public static ICollection<ProtocolData> AsProtocolData(this ProtocolData data)
        {
            // A set returns its own live DataElements collection, so changes to the result change
            // the set.
            if (data is ProtocolSetData)
            {
                return ((ProtocolSetData)data).DataElements;
            }
           
            byte[] bytes = data.Value;
            // Any other element has its raw bytes parsed into a collection.
            return RalleTix2Parser.GetDataElements(bytes);
        }

        /// <returns>Int32</returns>
        public static Int32 AsInt32(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException("data");
            // Needs at least four bytes. Only the first four are read, and any extra bytes are
            // ignored.
            if (data.Value.Length < 4)
                throw new FormatException(Resource.DataValueConvertToInt32Exception);

            // BitConverter reads in host order, so NetworkToHostOrder undoes the big-endian
            // layout; for example, 00 00 01 02 gives 258 on any host.
            return IPAddress.NetworkToHostOrder(BitConverter.ToInt32(data.Value, 0));
        }

        /// <returns>GUID</returns>
        public static Guid AsGuid(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException(Resource.DataValueNullException);

            // Exactly 16 bytes, matching what Set(Guid) writes.
            if (data.Value.Length != 16)
                throw new FormatException(Resource.DataValueConvertToGuidException);

            return new Guid(data.Value);
        }

        public static MacAddress AsMacAddress(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException(Resource.DataValueNullException);

            // Exactly six bytes are required.
            if (data.Value.Length != 6)
                throw new FormatException(Resource.DataValueConvertToMACAddressException);

            return new MacAddress(data.Value);
        }

        /// <returns>Byte</returns>
        public static Byte AsByte(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException(Resource.DataValueNullException);

            // Needs at least one byte, and only the first is returned.
            if (data.Value.Length < 1)
                throw new FormatException(Resource.DataValueConvertToByteException);

            return data.Value[0];
        }

        /// <returns>Bool</returns>
        public static Boolean AsBool(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException(Resource.DataValueNullException);

            // Exactly one byte is required. BitConverter.ToBoolean treats any non-zero value as
            // true.
            if (data.Value.Length != 1)
                throw new FormatException(Resource.DataValueConvertToBoolException);

            return BitConverter.ToBoolean(data.Value, 0);
        }

        /// <returns>DateTime</returns>
        public static DateTime AsDateTime(this ProtocolData data)
        {
            if (data == null || data.Value == null)
                throw new ArgumentNullException(Resource.DataValueNullException);

            // Exactly seven bytes, as written by Set(DateTime).
            if (data.Value.Length != 7)
                throw new FormatException(Resource.DataValueConvertToDateTimeException);

            // Bytes 0 and 1 hold the year in host order, followed by month, day, hour, minute and
            // second in one byte each. The result has DateTimeKind.Unspecified and no
            // milliseconds. Out-of-range fields make the DateTime constructor throw
            // ArgumentOutOfRangeException.
            return new DateTime(
                BitConverter.ToInt16(data.Value, 0),
                data.Value[2],
                data.Value[3],
                data.Value[4],
                data.Value[5],
                data.Value[6]);
        }
        #endregion

        #region Cast-from-type access

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value"></param>
        public static void Set(this ProtocolData data, ICollection<ProtocolData> value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            if (value == null)
                throw new ArgumentNullException("value");

            // The children are serialized once here, so later changes to the passed collection
            // don't reach this element.
            data.Value = RalleTix2Writer.WriteDataElements(value);
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value"></param>
        public static void Set(this ProtocolData data, MacAddress value)
        {
            // Relies on MacAddress's conversion to byte[]. The byte[] overload then rejects a null
            // array.
            data.Set((byte[])value);
        }

        /// <summary>
        /// Sets ProtocolData value to UTF-8 encoded string.
        /// </summary>
        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">String value</param>
        public static void Set(this ProtocolData data, String value)
        {
            Set(data, value, Encoding.UTF8);
        }

        /// <summary>
        /// Sets ProtocolData value to encoded string.
        /// </summary>
        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">String value</param>
        /// <param name="encoding">Encoding</param>
        public static void Set(this ProtocolData data, String value, Encoding encoding)
        {
            if (data == null)
                throw new ArgumentNullException(Resource.DataValueNullException);
            if (value == null)
                throw new ArgumentNullException(Resource.ValueNullException);
            if (encoding == null)
                throw new ArgumentNullException(Resource.EncodingNullException);

            // An empty string gives an empty payload, not a null one.
            data.Value = encoding.GetBytes(value);
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">Int32 value</param>
        public static void Set(this ProtocolData data, Int32 value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            // HostToNetworkOrder runs before GetBytes, so the bytes are big-endian on any host.
            data.Value = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(value));
        }
        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">UInt32 value</param>
        public static void Set(this ProtocolData data, UInt32 value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            // The cast to long selects the 64-bit HostToNetworkOrder, so the payload is eight
            // bytes; for example, 1 becomes seven zero bytes followed by 01.
            data.Value = BitConverter.GetBytes(IPAddress.HostToNetworkOrder((long)value));
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">Bool value</param>
        public static void Set(this ProtocolData data, Boolean value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            // BitConverter.GetBytes(bool) yields a single byte, which matches AsBool's
            // exact-length check.
            data.Value = BitConverter.GetBytes(value);
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">GUID value</param>
        public static void Set(this ProtocolData data, Guid value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            data.Value = value.ToByteArray();
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">Byte value</param>
        public static void Set(this ProtocolData data, Byte value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            data.Value = new byte[] { value };
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">ByteArray value</param>
        public static void Set(this ProtocolData data, Byte[] value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            if (value == null)
                throw new ArgumentNullException("value");

            data.Value = value;
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value"></param>
        public static void Set(this ProtocolStreamData data, Stream value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            if (value == null)
                throw new ArgumentNullException("value");

            // Ownership passes to the element, because ProtocolStreamData.Dispose closes this
            // stream.
            data.Stream = value;
        }

        /// <param name="data">ProtocolData instance</param>
        /// <param name="value">DateTime value</param>
        public static void Set(this ProtocolData data, DateTime value)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            // The year is cast to Int16 and written by BitConverter in host byte order, unlike the
            // integers above. Each remaining field fits in one byte. Milliseconds and DateTimeKind
            // are dropped, and no time zone conversion happens.
            byte[] year = BitConverter.GetBytes((Int16)value.Year);
            data.Value = new byte[] { year[0], year[1], (byte)value.Month, (byte)value.Day, (byte)value.Hour, (byte)value.Minute, (byte)value.Second };
        }

        #endregion
    }
}
