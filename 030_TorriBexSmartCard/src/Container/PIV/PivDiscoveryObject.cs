using System;
using System.Linq;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader;
using System.Collections.Generic;

namespace TorriBex.SmartCard.Container.PIV
{
    /// <summary>
    /// Dataset Represents the PIV Discovery Object container. This container can be read from the smart card, and all contained data elements are extracted.
    /// </summary>
    public class PivDiscoveryObject : TLVAbstractContainer
    {
        #region Constructor
        public PivDiscoveryObject()
            : base()
        {
            // The discovery object uses the single-byte tag 0x7E, so Lc is 3.
            DatasetTag = new byte[] { 0x7e };
            TagFoundCallback = SaveTag;
        }

        #endregion

        #region Abstract Implementation
        /// <summary>
        /// This container is optional
        /// </summary>
        public override bool Optional { get { return true; } }

        /// <summary>
        /// Retrieves the PIV Card Application AID
        /// </summary>
        public byte[] PIVCardApplicationAID
        {
            get
            {
                return GetElementAsBytes(Elements, "PIVCardApplicationAID");
            }
        }

        /// <summary>
        /// Retrieves the PIN Usage policy
        /// </summary>
        public byte[] PINUsagePolicy
        {
            get
            {
                return GetElementAsBytes(Elements, "PINUsagePolicy");
            }
        }

        #endregion

        #region Abstract overloads
        /// <summary>
        /// Validity here is a GET DATA probe. Status 0x69 0x82 is also accepted, so the card
        /// answering with that status still counts as valid.
        /// </summary>
        public override bool Validate(IReader reader)
        {
            byte[] responseBuffer; //buffer to hold the response from the smart card
            // Lc is fixed at 3 to fit the one-byte DatasetTag. A longer tag would need a different
            // Lc.
            List<byte> selectBuffer = new List<byte>(new byte[] {0x00, 0xcb, 0x3f, 0xff, 0x03, 0x5c, 0x01});
            selectBuffer.AddRange(DatasetTag);
            try
            {
                responseBuffer = reader.ExchangeAPDU(selectBuffer.ToArray());

                // This checks the status word, the last two response bytes.
                if (responseBuffer[responseBuffer.Length - 2] == 0x90 || responseBuffer[responseBuffer.Length - 2] == 0x61 || (responseBuffer[responseBuffer.Length - 2] == 0x69 && responseBuffer[responseBuffer.Length - 1] == 0x82))
                {
                    Valid = true;
                }
                else
                {
                    Valid = false;
                }

                // On 0x61 the same GET DATA is sent again and its response is discarded.
                if (responseBuffer[responseBuffer.Length - 2] == 0x61)
                {
                    reader.ExchangeAPDU(selectBuffer.ToArray());
                }      
            }
            catch
            {
                Valid = false;
            }
            return Valid;
        }
        #endregion

        #region Helper Methods

        private void SaveTag(byte[] tag, byte[] value)
        {
            // The two-byte tag 5F 2F becomes "5F-2F" because BitConverter inserts dashes between
            // bytes.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "4F":
                    name = "PIVCardApplicationAID";
                    break;
                case "5F-2F":
                    name = "PINUsagePolicy";
                    break;
            }
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
