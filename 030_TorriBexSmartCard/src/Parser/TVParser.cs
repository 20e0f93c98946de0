using System;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Parser
{
    /// <summary>
    /// Parses Tag-Value data where the tags and their lengths are kept apart from the values
    /// </summary>
    public class TVParser
    {
        /// <summary>
        /// Gets the data length stored in the first two bytes of the tag buffer
        /// </summary>
        /// <param name="tags">the tag buffer</param>
        /// <returns>the data length</returns>
        public static int GetDataLength(byte[] tags)
        {
            if (tags.Length < 2)
            {
                throw new ArgumentException(Resource.TagBufferMinimumLengthException);
            }
            // Big-endian: bytes 01 2C give 300.
            return (tags[0] << 8) | tags[1];
        }

        /// <summary>
        /// Sums up the lengths of all tags in the tag buffer
        /// </summary>
        /// <param name="tags">the tag buffer</param>
        /// <returns>the maximum data length</returns>
        public static int GetMaxDataLength(byte[] tags)
        {
            int total = 0;
            // Entries start after the 2-byte length prefix. They end at a 0xFE tag or at the end
            // of the buffer.
            int tagIndex = 2;
            while (tagIndex < tags.Length && tags[tagIndex] != 0xFE)
            {
                EnsureTagBytes(tags, tagIndex, 2);
                byte lengthByte = tags[tagIndex + 1];
                // Lengths 0x00 to 0x80 are stored in the byte itself. After 0x81 or 0xFF, the next
                // two bytes hold the length little-endian, so tag, 0x81, 2C, 01 means 300 over a
                // 4-byte entry. Any other length byte throws.
                if (lengthByte < 0x81)
                {
                    total += lengthByte;
                    tagIndex += 2;
                }
                else if (lengthByte == 0xFF || lengthByte == 0x81)
                {
                    EnsureTagBytes(tags, tagIndex, 4);
                    total += (tags[tagIndex + 3] << 8) | tags[tagIndex + 2];
                    tagIndex += 4;
                }
                else
                {
                    throw new NotImplementedException(Resource.DataLengthUnexpectedException);
                }
            }
            // The result is the sum plus 2, so lengths 3 and 300 give 305.
            return total + 2;
        }

        /// <summary>
        /// Walks the tag buffer and reports each tag with its value
        /// </summary>
        /// <param name="tags">the tag buffer</param>
        /// <param name="values">the value buffer</param>
        /// <param name="tagFound">called for each tag found</param>
        public static void Parse(byte[] tags, byte[] values, TagFound tagFound)
        {
            int tagIndex = 2;
            // Values are laid out back to back from offset 0 of the value buffer, in tag order.
            int valueIndex = 0;
            while (tagIndex < tags.Length && tags[tagIndex] != 0xFE)
            {
                EnsureTagBytes(tags, tagIndex, 2);
                byte lengthByte = tags[tagIndex + 1];
                if (lengthByte < 0x81)
                {
                    int length = lengthByte;
                    // A zero length still advances both indexes but reports nothing.
                    OnTagFound(values, tagFound, valueIndex, new byte[] { tags[tagIndex] }, length);
                    valueIndex += length;
                    tagIndex += 2;
                }
                else if (lengthByte == 0xFF || lengthByte == 0x81)
                {
                    EnsureTagBytes(tags, tagIndex, 4);
                    int length = (tags[tagIndex + 3] << 8) | tags[tagIndex + 2];
                    OnTagFound(values, tagFound, valueIndex, new byte[] { tags[tagIndex] }, length);
                    valueIndex += length;
                    tagIndex += 4;
                }
                else
                {
                    throw new NotImplementedException(Resource.DataLengthUnexpectedException);
                }
            }
        }

        /// <summary>
        /// Walks the tag buffer using single byte lengths and reports each tag with its value
        /// </summary>
        /// <param name="tags">the tag buffer</param>
        /// <param name="data">the value buffer</param>
        /// <param name="tagFound">called for each tag found</param>
        public static void Parse_old(byte[] tags, byte[] data, TagFound tagFound)
        {
            // Unlike Parse, values start at offset 2, every entry is exactly 2 bytes, and 0xFE
            // does not end the walk.
            int dataIndex = 2;
            for (int tagIndex = 2; tagIndex < tags.Length; tagIndex += 2)
            {
                EnsureTagBytes(tags, tagIndex, 2);
                byte tag = tags[tagIndex];
                int length = tags[tagIndex + 1];
                OnTagFound(data, tagFound, dataIndex, new byte[] { tag }, length);
                dataIndex += length;
            }
        }

        static void OnTagFound(byte[] data, TagFound tagFound, int dataIndex, byte[] tag, int length)
        {
            if (length > 0)
            {
                // Written as dataIndex > data.Length - length so that a large length cannot
                // overflow dataIndex + length.
                if (dataIndex < 0 || length > data.Length || dataIndex > data.Length - length)
                {
                    throw new ArgumentException(Resource.DataLengthUnexpectedException);
                }
                byte[] value = new byte[length];
                Array.Copy(data, dataIndex, value, 0, length);
                tagFound(tag, value);
            }
        }

        private static void EnsureTagBytes(byte[] tags, int tagIndex, int count)
        {
            // The same subtraction form avoids overflow in tagIndex + count.
            if (tagIndex > tags.Length - count)
            {
                throw new ArgumentException(Resource.DataLengthUnexpectedException);
            }
        }
    }
}
