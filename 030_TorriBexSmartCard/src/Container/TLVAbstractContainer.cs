using System;
using System.Collections.Generic;
using System.Linq;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Container
{
    /// <summary>
    /// This is the base class for containers fetched with GET DATA by a BER-TLV tag. Each derived
    /// class sets DatasetTag and TagFoundCallback in its constructor.
    /// </summary>
    public abstract class TLVAbstractContainer : AbstractContainer
    {
        #region Properties
        /// <summary>
        /// Raw containter data
        /// </summary>
        public byte[] RawData { get; protected set; }
        /// <summary>
        /// All TAG / Value contatainers are ReadOnly. 
        /// </summary>        
        public override bool ReadOnly { get { return true; } }

        /// <summary>
        /// Has this container been selected?
        /// </summary>
        public override bool Selected { get; set; }
        /// <summary>
        /// Is the container validated against the Security Object
        /// </summary>
        public override bool Valid { get; protected set; }
        /// <summary>
        /// Called as each TAG is discovered in the container. Should be defined in the derived class 
        /// constructor to map to method with the correct name space.
        /// </summary>
        protected TagFound TagFoundCallback { get; set; }

        /// <summary>
        /// This is the GET DATA tag list for the dataset. It must be set before Read, because
        /// GetDataset dereferences it.
        /// </summary>
        protected byte[] DatasetTag { get; set; }
        #endregion
        #region Constructor

        protected TLVAbstractContainer() 
            : base() {
        }
        #endregion

        #region AbstractContainer Overloads

        /// <summary>
        /// By default no card check is made, and the container always reports itself valid.
        /// </summary>
        public override bool Validate(IReader reader)
        {
            Valid = true;
            return true;
        }

        public override void Read(IReader reader)
        {
            // Elements are cleared first so a re-read does not keep stale or duplicate entries.
            Elements.Clear();
            RawData = GetDataset(DatasetTag, reader);
            BER_TLVParser.ParseBuffer(RawData, TagFoundCallback);
        }

        /// <summary>
        /// This parses an already-fetched buffer the same way Read does, without touching the card.
        /// </summary>
        public virtual void Parse(byte[] rawData)
        {
            Elements.Clear();
            RawData = rawData;
            BER_TLVParser.ParseBuffer(RawData, TagFoundCallback);
        }

        public override void Write(IReader reader)
        {
            throw new NotImplementedException();
        }
        #endregion

        #region Protected

        /// <summary>
        /// Retrieves the dataset container, and stores it in the RawData
        /// </summary>
        /// <param name="tag">Tag ID of Dataset</param>
        /// <param name="reader">Smart card reader to use</param>
        /// <returns></returns>
        protected virtual byte[] GetDataset(byte[] tag, IReader reader)
        {
            byte[] responseBuffer;
            // The GET DATA command is INS 0xCB with P1P2 0x3FFF, followed by a 0x5C tag list. Lc
            // at index 4 is filled in below.
            List<byte> selectBuffer = new List<byte>(new byte[] { 0, 0xcb, 0x3f, 0xff, 0x00, 0x5c });
            // Lc covers the 0x5C byte, the length byte and the tag. For a 3-byte tag, Lc is 5.
            selectBuffer[4] = (byte)(tag.Length + 2);
            selectBuffer.Add((byte)tag.Length);
            selectBuffer.AddRange(tag);
            //select the dataset given
            responseBuffer = reader.ExchangeAPDU(selectBuffer.ToArray());
            // This assumes the response holds at least the two status bytes.
            byte sw1 = responseBuffer[responseBuffer.Length - 2];
            byte sw2 = responseBuffer[responseBuffer.Length - 1];

            //check what the response was....
            if (sw1 != 0x90 && sw1 != 0x61)
                throw new SmartCardException(Resource.DatasetGetException, responseBuffer[responseBuffer.Length - 2], responseBuffer[responseBuffer.Length - 1]);

            // The data part is everything except the trailing SW1 SW2. A 2-byte response gives an
            // empty array.
            byte[] datasetData = new byte[responseBuffer.Length - 2];
            //copy the data out of the reponse buffer, if some was recieved, else leave data blank
            if (responseBuffer.Length > 2)
                Array.Copy(responseBuffer, 0, datasetData, 0, responseBuffer.Length - 2);

            int loopCount = 0;
            switch (sw1)
            {
                case 0x61:
                    {
                        // With SW1 0x61, SW2 gives the number of bytes still waiting. GET RESPONSE
                        // (INS 0xC0) requests exactly that many.
                        byte[] getResponseBuffer = new byte[5] { 0, 0xc0, 0, 0, sw2 };
                        do
                        {
                            responseBuffer = reader.ExchangeAPDU(getResponseBuffer);
                            // Only on the second GET RESPONSE (loopCount is 1 at that point): if
                            // the first eight bytes are all zero and the buffer holds at least 10
                            // bytes, those eight bytes are removed before the data is appended.
                            if(loopCount++ == 1 && responseBuffer.Length >= 10 && responseBuffer[0] == 0)
                            {
                                byte[] bits = new byte[8];
                                Array.Copy(responseBuffer, bits, 8);
                                if(bits.SequenceEqual(new byte[8]))
                                {
                                    byte[] resizedResponseBuffer  = new byte[responseBuffer.Length - 8];
                                    Array.Copy(responseBuffer, 8, resizedResponseBuffer, 0, resizedResponseBuffer.Length);
                                    responseBuffer = resizedResponseBuffer;
                                }
                            }
                            sw1 = responseBuffer[responseBuffer.Length - 2];
                            sw2 = responseBuffer[responseBuffer.Length - 1];
                            if (sw1 != 0x90 && sw1 != 0x61)
                                throw new SmartCardException(Resource.DatasetGetException, responseBuffer[responseBuffer.Length - 2], responseBuffer[responseBuffer.Length - 1]);

                            //resize the data to accomodate this reads data
                            if (responseBuffer.Length > 2)
                            {
                                int currentDataSize = datasetData.Length;
                                // Each chunk's data, without its status word, is appended to the
                                // bytes gathered so far.
                                Array.Resize<byte>(ref datasetData, datasetData.Length + (responseBuffer.Length - 2));
                                Array.Copy(responseBuffer, 0, datasetData, currentDataSize, responseBuffer.Length - 2);
                            }
                            // The next GET RESPONSE asks for the count reported in the latest SW2.
                            getResponseBuffer[4] = sw2;
                        } while (sw1 == 0x61);
                    }
                    break;
                case 0x90:
                    // For a plain 0x90 this rebuilds the same data copy made above.
                    datasetData = new byte[responseBuffer.Length - 2];
                    Array.Copy(responseBuffer, 0, datasetData, 0, responseBuffer.Length - 2);
                    break;
            }

            return datasetData;
        }
        #endregion

    }
}
