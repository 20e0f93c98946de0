/*
 * Reads a CAC PKI sign container by selecting one of two applets and then handing a second select
 * command, together with SaveTag, to the base ReadData. SaveTag maps each parsed tag to an element
 * name that the byte-array properties look up. Read tries the DoD applet first and falls back to
 * the CAC applet only when the first response's SW1 is neither 0x90 nor 0x61. If both selects
 * fail, it throws a SmartCardException. Validate repeats only the first select and records the
 * outcome in Valid.
 */
using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Container.Generic;

namespace TorriBex.SmartCard.Container.CAC
{
    /// <summary>
    /// CAC PKI Sign Object.
    /// </summary>
    public class CacTPKISign : TVAbstractContainer
    {
        #region Constructor / Destructor
        /// <summary>
        /// CAC PKI Sign Object constructor
        /// </summary>
        public CacTPKISign()
            : base()
        {
            // SaveTag is registered as the tag callback, and Read also passes it directly to
            // ReadData, so parsed tags land in Elements under the names the properties read.
            TagFoundCallback = SaveTag;
        }
        #endregion //Constructor / Destructor

        #region Properties

        /// <summary>
        /// Certificate
        /// </summary>
        public byte[] Certificate { get { return GetElementAsBytes(Elements, "Certificate"); } }
        /// <summary>
        /// Cert Info
        /// </summary>
        public byte[] CertInfo { get { return GetElementAsBytes(Elements, "CertInfo"); } }
        /// <summary>
        /// MSC User ID object
        /// </summary>
        public byte[] MSCUID { get { return GetElementAsBytes(Elements, "MSCUID"); } }
        /// <summary>
        /// Error Detection Code
        /// </summary>
        public byte[] ErrorDetectionCode { get { return GetElementAsBytes(Elements, "ErrorDetectionCode"); } }
        #endregion

        #region TLVAbstractContainer Overloads

        /// <summary>
        /// Not Optional
        /// </summary>
        public override bool Optional { get { return false; } }
        /// <summary>
        /// Performs Data Set Read
        /// </summary>
        public override void Read(IReader reader)
        {
            //Select US DoD Applet
            byte[] selApplet = new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x01 };
            byte[] response = reader.ExchangeAPDU(selApplet);
            // A response counts as success when SW1, the second-to-last byte, is 0x90 or 0x61; the
            // Length > 1 check keeps that index inside the array.
            if (response != null && response.Length > 1 && (response[response.Length - 2] == 0x90 || response[response.Length - 2] == 0x61))
            {
                selApplet = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x01, 0x01 };
                ReadData(reader, selApplet, SaveTag);
            }
            else  //Select CAC Applet
            {
                // Reached when the DoD select returned null, fewer than two bytes, or any other
                // SW1.
                selApplet = new byte[] { 0x00, 0xa4, 0x04, 0x00, 0x07, 0xa0, 0x00, 0x00, 0x01, 0x16, 0xa0, 0x01 };
                response = reader.ExchangeAPDU(selApplet);
                if (response != null && response.Length > 1 && (response[response.Length - 2] == 0x90 || response[response.Length - 2] == 0x61))
                {
                    selApplet = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0xA0, 0x01 };
                    ReadData(reader, selApplet, SaveTag);
                }
                else
                {
                    // The exception carries SW1 and SW2 taken from the CAC select response.
                    throw new SmartCardException(Properties.Resource.DatasetGetException, response[response.Length - 2], response[response.Length - 1]);
                }               
            }
        }
        /// <summary>
        /// Performs validation check against the security objecta ndcontainer
        /// </summary>
        public override bool Validate(IReader reader)
        {
            //Select US DoD Applet
            byte[] selApplet = new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x01 };
            try
            {
                // Only the DoD applet select is tried here; unlike Read there is no CAC fallback,
                // so a card that answers only the CAC select leaves Valid false.
                byte[] response = reader.ExchangeAPDU(selApplet);
                // As in Read, SW1 is the second-to-last response byte.
                if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
                {
                    Valid = false;
                }
                else
                {
                    Valid = true;
                }
            }
            catch
            {
                // Any exception from the exchange or the indexing, including one from a null or
                // too-short response, yields false instead of propagating.
                Valid = false;
            }

            return Valid;
        }
        #endregion

        #region Private

        /// <summary>
        /// Based on Parser, Saved a Tag
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="value"></param>
        private void SaveTag(byte[] tag, byte[] value)
        {
            // For a one-byte tag BitConverter gives two hex digits, e.g. {0x71} becomes "71" and
            // is stored as CertInfo; a tag not in the switch is stored under its hex text
            // unchanged.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "70":
                    name = "Certificate";
                    break;
                case "71":
                    name = "CertInfo";
                    break;
                case "72":
                    name = "MSCUID";
                    break;
                case "FE":
                    name = "ErrorDetectionCode";
                    break;
            }
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
