/*
 * Reads the PIV fingerprint data set through the base BER-TLV path and numbers each BC or BD
 * template in arrival order as Print1, Print2 and so on. The counter is reset at the start of
 * every Read or Parse, so a re-read restarts at Print1.
 */
using System;
using System.Linq;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Parser.CBEFF;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container.PIV
{
    /// <summary>
    /// Dataset Represents the PIV Fingerprints container. This container can be read from the smart card, and all contained data elements are extracted.
    /// </summary>
    public class PivFingerprints : TLVAbstractContainer
    {
        /// <summary>
        /// Number of templates saved since the last Read or Parse; it names the next element.
        /// </summary>
        private int templatesFound;

        #region Constructor
        public PivFingerprints()
            : base()
        {
            DatasetTag = new byte[] { 0x5F, 0xC1, 0x03 };
            TagFoundCallback = SaveTag;
        }
        #endregion //Constructor

        #region Properties

        /// <summary>
        /// First Images
        /// </summary>
        public byte[] Print1 { get { return GetElementAsBytes(Elements, "Print1"); } }
        /// <summary>
        /// Second Images
        /// </summary>
        public byte[] Print2 { get { return GetElementAsBytes(Elements, "Print2"); } }
        /// <summary>
        /// This container is NOT optional
        /// </summary>
        public override bool Optional { get { return false; } }
        #endregion

        #region Parse

        public override void Parse(byte[] rawData)
        {
            // Reset before the base call, which clears Elements and then calls SaveTag for each
            // tag.
            templatesFound = 0;
            base.Parse(rawData);
        }
        public override void Read(IReader reader)
        {
            templatesFound = 0;
            base.Read(reader);
        }
        #endregion

        #region HelperMethods

        protected void SaveTag(byte[] tag, byte[] value)
        {
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "BC":
                    templatesFound++;
                    // E.g. BC then BD gives Print1 and Print2; a third template would become
                    // Print3, which no property exposes.
                    name = "Print" + templatesFound;                    
                    break;
                case "BD":
                    templatesFound++;
                    name = "Print" + templatesFound;                  
                    break;
            }
            // Other tags keep their hex name.
            AddElement(new ContainerElement(name, value));
        }

        #endregion
    }
}
