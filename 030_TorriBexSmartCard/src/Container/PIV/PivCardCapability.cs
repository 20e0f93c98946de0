using System;
using System.Linq;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container.PIV
{
    /// <summary>
    /// Dataset Represents the PIV Card Capability container. This container can be read from the smart card, and all contained data elements are extracted.
    /// </summary>
    public class PivCardCapability : TLVAbstractContainer
    {
        #region Constructor
        /// <summary>
        /// Constructor
        /// </summary>
        public PivCardCapability()
            : base()
        {
            // GET DATA tag list for the Card Capability container.
            DatasetTag = new byte[] { 0x5f, 0xc1, 0x07 };
            TagFoundCallback = SaveTag;
        }
        #endregion //Constructor

        #region Properties
        /// <summary>
        /// Card Identifier   MANDATORY, tag 'F0'
        /// </summary>
        public byte[] CardIdentifier { get { return GetElementAsBytes(Elements, "CardIdentifier"); } }
        /// <summary>
        /// Capability Container Version Number   MANDATORY, tag 'F1'
        /// </summary>
        public byte[] CapabilityContainerVersion { get { return GetElementAsBytes(Elements, "CapabilityContainerVersion"); } }
        /// <summary>
        /// Capability Grammar Version Number   MANDATORY, tag 'F2'
        /// </summary>
        public byte[] CapabilityGrammarVersion { get { return GetElementAsBytes(Elements, "CapabilityGrammarVersion"); } }
        /// <summary>
        /// URL for the Applications CardURL   OPTIONAL, tag 'F3'
        /// </summary>
        public byte[] ApplicationsCardURL { get { return GetElementAsBytes(Elements, "ApplicationsCardURL"); } }
        /// <summary>
        /// PKCS#15   OPTIONAL, tag 'F4'
        /// </summary>
        public byte[] PKCS15 { get { return GetElementAsBytes(Elements, "PKCS15"); } }
        /// <summary>
        /// Registered Data Model number   MANDATORY, tag 'F5'
        /// </summary>
        public byte[] RegisteredDataModelNumber { get { return GetElementAsBytes(Elements, "RegisteredDataModelNumber"); } }
        /// <summary>
        /// Access Control Rule Table   OPTIONAL, tag 'F6'
        /// </summary>
        public byte[] AccessControlRuleTable { get { return GetElementAsBytes(Elements, "AccessControlRuleTable"); } }
        /// <summary>
        /// URL for the Extened Application CardURL, tag 'E3'
        /// </summary>
        public byte[] ExtendedApplicationCardURL { get { return GetElementAsBytes(Elements, "ExtendedApplicationCardURL"); } }
        /// <summary>
        /// Security Object Buffer, tag 'B4'
        /// </summary>
        public byte[] SecurityObjectBuffer { get { return GetElementAsBytes(Elements, "SecurityObjectBuffer"); } }

        #endregion

        #region Abstract Implementation
        /// <summary>
        /// This container is NOT optional
        /// </summary>
        public override bool Optional { get { return false; } }
        #endregion

        #region HelperMethods

        /// <summary>
        /// Maps the capability tags to names. Tags not listed are stored under their hex text.
        /// </summary>
        void SaveTag(byte[] tag, byte[] value)
        {
            // BitConverter gives uppercase hex, so tag byte 0xF0 becomes "F0".
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "F0":
                    name = "CardIdentifier";
                    break;
                case "F1":
                    name = "CapabilityContainerVersion";
                    break;
                case "F2":
                    name = "CapabilityGrammarVersion";
                    break;
                case "F3":
                    name = "ApplicationsCardURL";
                    break;
                case "F4":
                    name = "PKCS15";
                    break;
                case "F5":
                    name = "RegisteredDataModelNumber";
                    break;
                case "F6":
                    name = "AccessControlRuleTable";
                    break;
                case "E3":
                    name = "ExtendedApplicationCardURL";
                    break;
                case "B4":
                    name = "SecurityObjectBuffer";
                    break;
            }
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
