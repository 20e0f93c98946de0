using System;
using System.Collections.Generic;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container
{
    /// <summary>
    /// Base of the CAC containers: a file whose tags and lengths sit in a tag buffer and whose
    /// values sit in a value buffer, both read with READ BUFFER (80 52) after the file is selected.
    /// </summary>
    public abstract class TVAbstractContainer : AbstractContainer
    {
        const byte TagBuffer = 0x01;
        const byte ValueBuffer = 0x02;
        const int MaxChunk = 0xFF;

        protected TVAbstractContainer()
            : base()
        {
        }

        /// <summary>
        /// All Tag / Value containers are read only.
        /// </summary>
        public override bool ReadOnly { get { return true; } }

        public override bool Selected { get; set; }

        public override bool Valid { get; protected set; }

        /// <summary>
        /// Called as each tag is found in the container
        /// </summary>
        protected TagFound TagFoundCallback { get; set; }

        public override void Write(IReader reader)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Selects the file with selectApdu, reads its tag and value buffers and reports each tag
        /// to tagFound.
        /// </summary>
        protected void ReadData(IReader reader, byte[] selectApdu, TagFound tagFound)
        {
            Elements.Clear();
            byte[] response = reader.ExchangeAPDU(selectApdu);
            if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61))
                throw new SmartCardException(Resource.FileSelectionException, response.Length < 2 ? (byte)0 : response[response.Length - 2], response.Length < 2 ? (byte)0 : response[response.Length - 1]);
            Selected = true;

            byte[] tags = ReadBuffer(reader, TagBuffer, 0, 2);
            tags = ReadBuffer(reader, TagBuffer, 0, TVParser.GetDataLength(tags) + 2);
            byte[] values = ReadBuffer(reader, ValueBuffer, 0, 2);
            values = ReadBuffer(reader, ValueBuffer, 2, TVParser.GetDataLength(values));
            TVParser.Parse(tags, values, tagFound);
        }

        /// <summary>
        /// Reads count bytes of a buffer from offset, in chunks of at most 255 bytes
        /// </summary>
        private static byte[] ReadBuffer(IReader reader, byte bufferType, int offset, int count)
        {
            List<byte> data = new List<byte>();
            while (data.Count < count)
            {
                int position = offset + data.Count;
                byte chunk = (byte)Math.Min(MaxChunk, count - data.Count);
                byte[] response = reader.ExchangeAPDU(new byte[] { 0x80, 0x52, (byte)(position >> 8), (byte)position, 0x02, bufferType, chunk });
                if (response.Length < 2)
                    throw new SmartCardException(bufferType == TagBuffer ? Resource.ReadTagBufferReturnNoStatusWordsException : Resource.ReadValueBufferReturnNoStatusWordsException);
                byte sw1 = response[response.Length - 2];
                if (sw1 != 0x90 && sw1 != 0x61)
                    throw new SmartCardException(bufferType == TagBuffer ? Resource.TagBufferNotFoundException : Resource.ValueBufferReadException, sw1, response[response.Length - 1]);
                if (response.Length == 2)
                    break;
                for (int i = 0; i < response.Length - 2 && data.Count < count; i++)
                    data.Add(response[i]);
            }
            return data.ToArray();
        }
    }
}
