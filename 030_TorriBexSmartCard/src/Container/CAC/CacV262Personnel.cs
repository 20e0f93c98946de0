using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Container.Generic;

namespace TorriBex.SmartCard.Container.CAC
{
    /// <summary>
    /// CAC Personnel Object
    /// </summary>
    public class CacV262Personnel : TVAbstractContainer
    {
        #region Constructor / Destructor
        /// <summary>
        /// CAC Personnel object constructor
        /// </summary>
        public CacV262Personnel()
            : base()
        {
            TagFoundCallback = SaveTag;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Contractor code
        /// </summary>
        public byte[] ContractorCode { get { return GetElementAsBytes(Elements, "ContractorCode"); } }
        /// <summary>
        /// US Gov Agency Code
        /// </summary>
        public byte[] USGovAgencyCode { get { return GetElementAsBytes(Elements, "USGovAgencyCode"); } }
        /// <summary>
        /// Branch of Service
        /// </summary>
        public string BranchOfService { get { return GetElementAsString(Elements, "BranchOfService"); } }
        /// <summary>
        /// Pay Grade
        /// </summary>
        public string PayGrade { get { return GetElementAsString(Elements, "PayGrade"); } }
        /// <summary>
        /// Rank
        /// </summary>
        public string Rank { get { return GetElementAsString(Elements, "Rank"); } }
        /// <summary>
        /// Personal category
        /// </summary>
        public string PersonalCategory { get { return GetElementAsString(Elements, "PersonalCategory"); } }
        /// <summary>
        /// Gov Agency Code
        /// </summary>
        public byte[] NonUSGovAgency { get { return GetElementAsBytes(Elements, "NonUSGovAgency"); } }
        /// <summary>
        /// Pay Plan
        /// </summary>
        public string PayPlan { get { return GetElementAsString(Elements, "PayPlan"); } }
        /// <summary>
        /// Entitlement Condition
        /// </summary>
        public byte[] EntitlementCond { get { return GetElementAsBytes(Elements, "EntitlementCond"); } }
        /// <summary>
        /// Not optional
        /// </summary>
        public override bool Optional { get { return false; } }
        #endregion

        #region TLVAbstractContainer Overloads

        /// <summary>
        /// Performs Data Set Read
        /// </summary>
        public override void Read(IReader reader)
        {
            // File ID 0x02 0x01 is selected in the current applet, so an applet must already be
            // selected.
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x01 };
            ReadData(reader, selFile, SaveTag);
        }
        /// <summary>
        /// Performs validation check against the dataset
        /// </summary>
        public override bool Validate(IReader reader)
        {
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x01 };
            try
            {
                byte[] response = reader.ExchangeAPDU(selFile);
                // SW1 decides validity, and any exception counts as invalid.
                if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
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
        #endregion

        #region Private

        /// <summary>
        /// Based on Parser, Saved a Tag
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="value"></param>
        private void SaveTag(byte[] tag, byte[] value)
        {
            // Cases are hex strings. "20" is tag byte 0x20, and "D3" is 0xD3.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                case "19":
                    name = "ContractorCode";
                    break;
                case "20":
                    name = "USGovAgencyCode";
                    break;
                case "24":
                    name = "BranchOfService";
                    break;
                case "25":
                    name = "PayGrade";
                    break;
                case "26":
                    name = "Rank";
                    break;
                case "34":
                    name = "PersonalCategory";
                    break;
                case "35":
                    name = "NonUSGovAgency";
                    break;
                case "36":
                    name = "PayPlan";
                    break;
                case "D3":
                    name = "EntitlementCond";
                    break;
            }
            // Unmapped tags remain available under their hex name.
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }

}
