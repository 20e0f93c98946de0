/*
 * Selects the facial image data group by file identifier, stores tag BC as "Image", and parses
 * that block with CBEFFParser the first time CBEFF is read. ImageType and Image take the first
 * face image of the parsed result, falling back to Unknown or null. Validate clears both the
 * elements and the cached parse, so the next access reparses whatever Read loads afterwards.
 */
using System;
using TorriBex.SmartCard.Logging;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Parser.CBEFF;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacTImage : TVAbstractContainer
    {
        /// <summary>
        /// Cached parse result; it is null until a parse succeeds, and null again after Validate.
        /// </summary>
        CBEFF cbeff;

        public CacTImage()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        public CBEFF CBEFF
        {
            get
            {
                if (cbeff == null)
                {
                    // Any parse exception is swallowed and cbeff stays null, so every later access
                    // tries the parse again.
                    try
                    {
                        cbeff = CBEFFParser.Parse((byte[])GetElementAsBytes(Elements, "Image"));
                    }
                    catch { /* ignore exception */ }
                }
                return cbeff;
            }
        }

        public ImageDataType ImageType
        {
            get
            {
                // Checks for a parsed record with at least one face image before indexing. A
                // missing record or an empty list gives Unknown instead of an exception.
                if ((CBEFF != null) && (CBEFF.FaceImages != null) && (CBEFF.FaceImages.Count > 0))
                {
                    return CBEFF.FaceImages[0].ImageDataType;
                }
                else
                {
                    return ImageDataType.Unknown;  
                }
            }
        }

        public byte[] Image
        {
            get
            {
                // Uses the same check as ImageType, returning null when no face image was parsed.
                if ((CBEFF != null) && (CBEFF.FaceImages != null) && (CBEFF.FaceImages.Count > 0))
                {
                    return CBEFF.FaceImages[0].Image;
                }
                else
                {
                    return null;
                }
            }
        }

        public override bool Optional { get { return true; } }

        public override void Read(IReader reader)
        {
            // SELECT by a two-byte file identifier; Validate sends the same command.
            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x60, 0x30 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            // Elements and the cbeff cache are cleared first, so the image is parsed again.
            Elements.Clear();
            cbeff = null;

            byte[] apdu = { 0x00, 0xa4, 0x02, 0x00, 0x02, 0x60, 0x30 };

            try
            {
                byte[] result = reader.ExchangeAPDU(apdu);

                // An SW1 of 0x90 or 0x61 counts as present. Exceptions are treated
                // as absent.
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
            // 0xBC becomes "BC" and is renamed "Image", the name the CBEFF getter parses.
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "BC":
                    tagName = "Image";
                    break;
            }

            AddElement(new ContainerElement(tagName, value));
        }
    }
}
