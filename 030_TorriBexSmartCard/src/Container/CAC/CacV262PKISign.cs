using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Container.Generic;

namespace TorriBex.SmartCard.Container.CAC
{
    /// <summary>
    /// CAC V 2.6 PKI Sign Object.
    /// </summary>
    public class CacV262PKISign : TVAbstractContainer
    {
        #region Constructor / Destructor
        /// <summary>
        /// CAC V 2.6 PKI Sign Object constructor
        /// </summary>
        public CacV262PKISign()
            : base()
        {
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
            //Select CAC PKI Applet
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x01, 0x01 };
            // Unlike CacTPKISign, this reads file 0x01 0x01 without selecting an applet first. It
            // relies on the DoD applet already being selected, for example by Validate.
            ReadData(reader, selFile, SaveTag);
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
                byte[] response = reader.ExchangeAPDU(selApplet);
                // Only SW1 is checked, and any exception makes the result
                // false.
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
            // Tag bytes become uppercase hex text, for example 0x71 becomes "71".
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
            // Unknown tags are stored under their hex text.
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
