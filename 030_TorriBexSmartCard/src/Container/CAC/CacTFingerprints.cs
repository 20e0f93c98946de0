/*
 * Selects a fingerprint data group by a two-byte file identifier and stores tag BC under the name
 * "Print", which the Print property returns as raw bytes. Validate clears earlier elements before
 * checking the SELECT response. As a result, nothing from a previous read survives a validation.
 */
using System;
using TorriBex.SmartCard.Logging;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacTFingerprints : TVAbstractContainer
    {
        public CacTFingerprints()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        public byte[] Print
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "Print");
            }
        }

        /// <summary>
        /// Returns true, so this container is marked optional.
        /// </summary>
        public override bool Optional { get { return true; } }

        public override void Read(IReader reader)
        {
            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x60, 0x10 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            // Clearing happens before the exchange, so elements from an earlier Read are gone
            // whether the check passes or fails.
            Elements.Clear();

            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x60, 0x10 };

            try
            {
                byte[] result = reader.ExchangeAPDU(apdu);

                // 0x90 or 0x61 as SW1 counts as present. Exceptions are
                // treated as absent.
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

        protected void SaveTag(byte[] tag, byte[] value)
        {
            // 0xBC becomes "BC" and is renamed "Print"; any other tag is stored under its hex
            // text.
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "BC":
                    tagName = "Print";
                    break;
            }

            AddElement(new ContainerElement(tagName, value));


        }
    }
}
