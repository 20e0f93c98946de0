using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Container.Generic;

namespace TorriBex.SmartCard.Container.CAC
{
    /// <summary>
    /// CAC Security Object object.
    /// </summary>
    public class CacTSecurityObject : TVAbstractContainer
    {
        #region Constructor / Destructor
        /// <summary>
        /// CAC Security object constructor
        /// </summary>
        public CacTSecurityObject()
            : base()
        {
            TagFoundCallback = SaveTag;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Not optional
        /// </summary>
        public override bool Optional { get { return false; } }

        /// <summary>
        /// Mapping of Data Group object. Tag BA
        /// </summary>
        public byte[] MappingOfDGToDataObjects { get { return GetElementAsBytes(Elements, "MappingOfDGToDataObjects"); } }
        /// <summary>
        /// Includes data groups
        /// </summary>
        public byte[] SecurityObject { get { return GetElementAsBytes(Elements, "SecurityObject"); } }
        /// <summary>
        /// This field contains a checksum on the mapping and security objects.
        /// </summary>
        public byte[] ErrorDetectionCode { get { return GetElementAsBytes(Elements, "ErrorDetectionCode"); } }
        #endregion

        #region TLVAbstractContainer Overloads

        /// <summary>
        /// Performs Data Set Read
        /// </summary>
        public override void Read(IReader reader)
        {
            // The security object is read from file ID 0x90 0x00 in whichever applet is currently
            // selected. This class does not select an applet itself, so it depends on an earlier
            // select.
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x90, 0x00 };
            ReadData(reader, selFile, SaveTag);
        }
        /// <summary>
        /// Performs validation check against the security object
        /// </summary>
        public override bool Validate(IReader reader)
        {
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x90, 0x00 };
            // The exchange and the status check share one try block. Any failure, including an
            // empty response, yields false.
            try
            {
                byte[] response = reader.ExchangeAPDU(selFile);
                // Only SW1, the second-to-last response byte, is tested, against 0x90 (done) or 0x61
                // (more data available).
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
            // Tags are matched as uppercase hex text. "BA" matches tag byte 0xBA.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "BA":
                    name = "MappingOfDGToDataObjects";
                    break;
                case "BB":
                    name = "SecurityObject";
                    break;
                case "FE":
                    name = "ErrorDetectionCode";
                    break;
            }
            // Tags outside the switch are kept under their hex name.
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
