/*
 * Reads the PIV facial image data set and saves tag BC as the "Image" element. That element is
 * parsed on demand into a CBEFF structure, which the ImageType and Image properties read from. The
 * parsed result is cached in cbeff, and SaveTag clears that cache, so data from a new Read or
 * Parse is reparsed on next access. Validate sends the data request for DatasetTag and treats SW1
 * 0x90 or 0x61, or the status 0x69 0x82, as valid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Parser.CBEFF;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container.PIV
{
    /// <summary>
    /// Class Represents the PIV Image container. This container can be read from the smart card, and all contained data elements are extracted.
    /// </summary>
    public class PivImage : TLVAbstractContainer
    {
        /// <summary>
        /// The parsed CBEFF is cached after the first successful parse and is cleared whenever a
        /// tag is saved.
        /// </summary>
        private CBEFF cbeff;

        #region Constructor
        public PivImage()
        {
            DatasetTag = new byte[] { 0x5f, 0xc1, 0x08}; 
            TagFoundCallback = SaveTag;
        }

        #endregion

        #region Properties
        /// <summary>
        /// FacialImage
        /// </summary>
        public CBEFF CBEFF
        {
            get
            {
                if (cbeff == null)
                {
                    try
                    {
                        // Parse failures are swallowed and leave cbeff null, so the getter returns
                        // null and tries parsing again on the next access.
                        cbeff = CBEFFParser.Parse(GetElementAsBytes(Elements, "Image"));
                    }
                    catch
                    {
                    }
                }
                return cbeff;
            }
        }

        /// <summary>
        /// Image type (JPEG/JPEG2000)
        /// </summary>
        public ImageDataType ImageType
        {
            get
            {
                // Only the first face image is used; with no CBEFF or no face images the type is
                // Unknown.
                if (CBEFF != null && CBEFF.FaceImages != null && CBEFF.FaceImages.Count > 0)
                {
                    return CBEFF.FaceImages[0].ImageDataType;
                }
                else
                {
                    return ImageDataType.Unknown;
                }
            }
        }

        /// <summary>
        /// Image bytes
        /// </summary>
        public byte[] Image
        {
            get
            {
                if (CBEFF != null && CBEFF.FaceImages != null && CBEFF.FaceImages.Count > 0)
                {
                    return CBEFF.FaceImages[0].Image;
                }
                // Null when parsing failed or found no face image.
                return null;
            }
        }
        /// <summary>
        /// This container is Optional
        /// </summary>
        public override bool Optional { get { return true; } }
        #endregion

        #region TLVAbstractContainer Overloads
        public override bool Validate(IReader reader)
        {
            byte[] responseBuffer; //buffer to hold the response from the smart card
            // The length byte 5 covers 0x5C, the tag length byte 3 and the three DatasetTag bytes.
            List<byte> selectBuffer = new List<byte>(new byte[] {0x00, 0xcb, 0x3f, 0xff, 0x05, 0x5c, 0x03});
            selectBuffer.AddRange(DatasetTag);
            try
            {
                responseBuffer = reader.ExchangeAPDU(selectBuffer.ToArray());

                if (responseBuffer[responseBuffer.Length - 2] == 0x90 || responseBuffer[responseBuffer.Length - 2] == 0x61 || (responseBuffer[responseBuffer.Length - 2] == 0x69 && responseBuffer[responseBuffer.Length - 1] == 0x82))
                {
                    Valid = true;
                }
                else
                {
                    Valid = false;
                }

                // When SW1 is 0x61 the same request is sent once more and its response is ignored.
                if (responseBuffer[responseBuffer.Length - 2] == 0x61)
                {
                    reader.ExchangeAPDU(selectBuffer.ToArray());
                }      
            }
            catch
            {
                // A null or too-short response throws while indexing and is reported as not valid.
                Valid = false;
            }
            return Valid;
        }
        #endregion
        #region HelperMethods

        protected void SaveTag(byte[] tag, byte[] value)
        {
            // Cleared on each saved tag so a cached CBEFF never outlives the element it was built
            // from.
            cbeff = null;
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "BC":
                    name = "Image";
                    break;
            }
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
