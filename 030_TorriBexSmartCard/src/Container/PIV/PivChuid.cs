/*
 * Holds the PIV CHUID data set. The base class fetches the object named by DatasetTag and parses
 * it as BER-TLV, calling SaveTag for each tag, and the properties read the stored values back.
 * Element keys come from DataElement names, so SaveTag and the properties share one spelling.
 */
using System;
using System.Linq;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container.PIV
{
    /// <summary>
    /// Dataset Represents the PIV CHUID (Cardholder Unique Identifier) container. This container can be read from the smart card, and all contained data elements are extracted.
    /// </summary>
    public class PivChuid : TLVAbstractContainer
    {
        #region Constructor
        public PivChuid()
            : base()
        {
            // GetDataset wraps these three bytes into the request as length 5, then 0x5C, then 3,
            // then the tag bytes.
            DatasetTag = new byte[] { 0x5f, 0xc1, 0x02 };
            TagFoundCallback = SaveTag;
        }

        #endregion

        #region TLVAbstractContainer Overloads (Implementation)
        /// <summary>
        /// This container is NOT optional
        /// </summary>
        public override bool Optional { get { return false; } }
        #endregion

        #region Properties

        /// <summary>
        /// Has a value only once Read or Parse has passed tag 30 to SaveTag.
        /// </summary>
        public byte[] FASCN { get { return GetElementAsBytes(Elements, DataElement.FASCN.ToString()); } }

        public byte[] GUID { get { return GetElementAsBytes(Elements, DataElement.GUID.ToString()); } }

        public byte[] DUNS
        {
            get { return GetElementAsBytes(Elements, DataElement.DUNS.ToString()); }
        }

        /// <summary>
        /// Tag 35 is stored raw and converted to DateTime? only when this property is read.
        /// </summary>
        public DateTime? Expiration
        {
            get { return GetElementAsDate(Elements, DataElement.ExpirationDate.ToString()); }
        }

        public byte[] AuthenticationKeyMap
        {
            get { return GetElementAsBytes(Elements, DataElement.AuthenticationKeyMap.ToString()); }
        }

        public byte[] IssuerAsymmetricSignature
        {
            get { return GetElementAsBytes(Elements, DataElement.IssuerAsymmetricSignature.ToString()); }
        }
        #endregion


        #region Helper Methods

        private void SaveTag(byte[] tag, byte[] value)
        {
            // Tags arrive as byte arrays, so a one-byte tag {0x3E} becomes "3E" and is saved under
            // the IssuerAsymmetricSignature name.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "30":
                    name = DataElement.FASCN.ToString();
                    break;
                case "33":
                    name = DataElement.DUNS.ToString();
                    break;
                case "34":
                    name = DataElement.GUID.ToString();
                    break;
                case "35":
                    name = DataElement.ExpirationDate.ToString();
                    break;
                case "3D":
                    name = DataElement.AuthenticationKeyMap.ToString();
                    break;
                case "3E":
                    name = DataElement.IssuerAsymmetricSignature.ToString();
                    break;
            }
            // Tags outside the switch are kept under their hex text.
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
