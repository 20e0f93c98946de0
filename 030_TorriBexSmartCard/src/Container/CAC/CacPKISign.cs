/*
 * Selects a certificate data group by application identifier and stores its tag-value fields under
 * names that the byte-array properties read back. Validate checks only SW1 of the SELECT response.
 * Read passes the same command and SaveTag to the base class's ReadData. SaveTag maps tags 70, 71,
 * 72 and FE to names and stores every tag, whether mapped or not.
 */
using System;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacPKISign : TVAbstractContainer
    {
        public CacPKISign()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        public byte[] Certificate
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "Certificate");
            }
        }

        public byte[] CertInfo
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "CertInfo");
            }
        }

        public byte[] MSCUID
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "MSCUID");
            }
        }
        public byte[] ErrorDetectionCode
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "ErrorDetectionCode");
            }
        }
        /// <summary>
        /// Returns false, unlike CacBcAdmin and the image and fingerprint containers, which return
        /// true.
        /// </summary>
        public override bool Optional { get { return false; } }

        public override void Read(IReader reader)
        {
            // SELECT by application identifier, where 07 is the length of the seven identifier
            // bytes. Validate repeats these bytes, so any change must be made in both places.
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x01 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x01 };
            
            try
            {
                // If the exchange throws, or the response has fewer than two bytes, the catch sets
                // Valid to false.
                byte[] result = reader.ExchangeAPDU(apdu);

                // Accepts an SW1 of 0x90 (success) or 0x61 (more bytes available).
                if ((result[result.Length - 2] != 0x90) && (result[result.Length - 2] != 0x61))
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

        private void SaveTag(byte[] tag, byte[] value)
        {
            // A tag byte 0x70 becomes "70". Hex letters come out in uppercase, which is why the
            // case reads "FE".
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "70":
                    tagName = "Certificate";
                    break;
                case "71":
                    tagName = "CertInfo";
                    break;
                case "72":
                    tagName = "MSCUID";
                    break;
                case "FE":
                    tagName = "ErrorDetectionCode";
                    break;
            }

            AddElement(new ContainerElement(tagName, value));
        }
    }
}
