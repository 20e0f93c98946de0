/*
 * Lets callers add elements by ReservedTagsEnum member instead of a raw number. Each overload
 * casts the enum to UInt16 and forwards to the matching Add in ProtocolDataExtension. Encoding,
 * null checks and chaining all come from there.
 */
using System;
using MacAddress = TorriBex.Net.MacAddress;
using System.IO;

namespace TorriBex.Messaging
{
    public static class ReservedTagsEnumExtensions
    {
        /// SEE: ProtocolDataExtension

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, byte data)
        {
            // Overload resolution on the byte argument picks the byte Add, so the payload is one
            // byte rather than a four-byte integer.
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, MacAddress data)
        {
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, byte[] data)
        {
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, string data)
        {
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, Stream data)
        {
            // Reaches the Stream Add, which wraps the stream in a ProtocolStreamData that closes
            // it on disposal.
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, Int32 data)
        {
            // Encoded as four big-endian bytes by the Int32 Set.
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, Guid data)
        {
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, DateTime data)
        {
            return item.Add((UInt16)tag, data);
        }

        public static ProtocolDataCollection Add(this ProtocolDataCollection item, ReservedTagsEnum tag, ProtocolDataCollection data)
        {
            // ProtocolDataCollection implements ICollection<ProtocolData>, so this reaches the set
            // overload and nests the data as a ProtocolSetData.
            return item.Add((UInt16)tag, data);
        }
    }
}
