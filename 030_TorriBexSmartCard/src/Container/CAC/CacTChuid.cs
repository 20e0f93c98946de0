/*
 * Reads a data group selected by file identifier rather than application identifier and exposes
 * its fields under DataElement names. SaveTag converts each known tag to the ToString of a
 * DataElement member, and the getters look up the same ToString values. Because both sides use the
 * enum, the keys cannot drift apart the way literal strings could. Validate checks SW1 of the
 * SELECT response, and Read hands the command and SaveTag to ReadData.
 */
using System;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacTChuid : TVAbstractContainer
    {
        /// <summary>
        /// Registers SaveTag as the base class's tag callback.
        /// </summary>
        public CacTChuid()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }
        /// <summary>
        /// Returns false, so this container is not marked optional.
        /// </summary>
        public override bool Optional { get { return false; } }

        public byte[] FASCN
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, DataElement.FASCN.ToString());
            }
        }
        public byte[] GUID
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, DataElement.GUID.ToString());
            }
        }
        public byte[] DUNS
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, DataElement.DUNS.ToString());
            }
        }
        /// <summary>
        /// Reads the element stored for tag 35 through GetElementAsDate; its key is ExpirationDate,
        /// although the property is named Expiration.
        /// </summary>
        public DateTime? Expiration
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, DataElement.ExpirationDate.ToString());
            }
        }
        public byte[] AuthenticationKeyMap
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, DataElement.AuthenticationKeyMap.ToString());
            }
        }
        public byte[] IssuerAsymmetricSignature
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, DataElement.IssuerAsymmetricSignature.ToString());
            }
        }

        public override void Read(IReader reader)
        {
            // SELECT with P1 02, followed by 02 as the length of the two-byte file identifier.
            // Validate sends the identical command.
            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x30, 0x00 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x30, 0x00 };

            try
            {
                // A short response or any exception from the exchange ends in the catch with Valid
                // false.
                byte[] result = reader.ExchangeAPDU(apdu);

                // An SW1 of 0x90 or 0x61 counts as a successful select.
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
            // For example, 0x3D gives "3D", which maps to AuthenticationKeyMap. Tags not in the
            // switch keep their hex text as the key.
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "30":
                    tagName = DataElement.FASCN.ToString();
                    break;
                case "33":
                    tagName = DataElement.DUNS.ToString();
                    break;
                case "34":
                    tagName = DataElement.GUID.ToString();
                    break;
                case "35":
                    tagName = DataElement.ExpirationDate.ToString();
                    break;
                case "3D":
                    tagName = DataElement.AuthenticationKeyMap.ToString();
                    break;
                case "3E":
                    tagName = DataElement.IssuerAsymmetricSignature.ToString();
                    break;

            }

            AddElement(new ContainerElement(tagName, value));
        }
    }
}
