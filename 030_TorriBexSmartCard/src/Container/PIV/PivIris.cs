/*
 * Reads the PIV iris data set through the base BER-TLV path and names every tag except FE as
 * Iris1, Iris2 and so on in arrival order; Print1 and Print2 return the first two. The counter is
 * reset before each Read or Parse.
 */
using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Parser.CBEFF;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container.PIV
{
    public class PivIris : TLVAbstractContainer
    {
        /// <summary>
        /// Counts the non-FE tags saved since the last Read or Parse.
        /// </summary>
        private int templatesFound;
        #region Constructor
        public PivIris() :
            base()
        {
            DatasetTag = new byte[] { 0x5F, 0xC1, 0x21 };
            TagFoundCallback = SaveTag;
        }
        #endregion

        #region Properties

        /// <summary>
        /// First Images
        /// </summary>
        public byte[] Print1 { get { return GetElementAsBytes(Elements, "Iris1"); } }
        /// <summary>
        /// Second Images
        /// </summary>
        public byte[] Print2 { get { return GetElementAsBytes(Elements, "Iris2"); } }
        /// <summary>
        /// This container is Optional
        /// </summary>
        public override bool Optional { get { return true; } }
        #endregion

        #region Parse

        public override void Parse(byte[] rawData)
        {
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
                // FE keeps the name "FE" and does not advance the count.
                case "FE":
                    break;
                default:
                    templatesFound++;
                    // E.g. two other tags followed by FE give Iris1, Iris2 and "FE".
                    name = "Iris" + templatesFound;
                    break;
            }
            AddElement(new ContainerElement(name, value));
        }

        #endregion

    }
}
