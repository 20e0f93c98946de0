/*
 * Reads the personnel data group (contractor and agency codes, branch, pay grade, rank, category,
 * pay plan and entitlement) from the card. Validate sends a SELECT by application identifier and
 * keeps the outcome in Valid. Read hands the same command and SaveTag to the base class's
 * ReadData. The tag map and getters are the same as CacBcAdmin's; only the selected identifier and
 * Optional differ.
 */
using System;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacPersonnel : TVAbstractContainer
    {
        /// <summary>
        /// Registers SaveTag as the tag callback used by the base class.
        /// </summary>
        public CacPersonnel()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        /// <summary>
        /// Codes stay as raw byte arrays, while branch, grade, rank, category and plan come back
        /// through GetElementAsString. Each getter uses the name SaveTag assigns.
        /// </summary>
        public byte[] ContractorCode
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "ContractorCode");
            }
        }

        public byte[] USGovAgencyCode
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "USGovAgencyCode");
            }
        }

        public string BranchOfService
        {
            get
            {
                return (string)GetElementAsString(Elements, "BranchOfService");
            }
        }

        public string PayGrade
        {
            get
            {
                return (string)GetElementAsString(Elements, "PayGrade");
            }
        }

        public string Rank
        {
            get
            {
                return (string)GetElementAsString(Elements, "Rank");
            }
        }

        public string PersonalCategory
        {
            get
            {
                return (string)GetElementAsString(Elements, "PersonalCategory");
            }
        }

        public byte[] NonUSGovAgency
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "NonUSGovAgency");
            }
        }

        public string PayPlan
        {
            get
            {
                return (string)GetElementAsString(Elements, "PayPlan");
            }
        }

        public byte[] EntitlementCond
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "EntitlementCond");
            }
        }

        /// <summary>
        /// Returns false, while CacBcAdmin, which has the same fields, returns true.
        /// </summary>
        public override bool Optional { get { return false; } }

        public override void Read(IReader reader)
        {
            // SELECT by application identifier; the final two identifier bytes (02 01) select this
            // group. Validate sends identical bytes.
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x02, 0x01 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x02, 0x01 };

            try
            {
                byte[] result = reader.ExchangeAPDU(apdu);

                // Only SW1 is tested; 0x90 or 0x61 means the select succeeded.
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

            // An exception or a response shorter than two bytes leaves Valid false through the
            // catch.
            return Valid;
        }

        private void SaveTag(byte[] tag, byte[] value)
        {
            // Hex text of the tag; for example, 0xD3 gives "D3", which maps to "EntitlementCond".
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "19":
                    tagName = "ContractorCode";
                    break;
                case "20":
                    tagName = "USGovAgencyCode";
                    break;
                case "24":
                    tagName = "BranchOfService";
                    break;
                case "25":
                    tagName = "PayGrade";
                    break;
                case "26":
                    tagName = "Rank";
                    break;
                case "34":
                    tagName = "PersonalCategory";
                    break;
                case "35":
                    tagName = "NonUSGovAgency";
                    break;
                case "36":
                    tagName = "PayPlan";
                    break;
                case "D3":
                    tagName = "EntitlementCond";
                    break;
            }

            // Unmapped tags are stored under their hex text and no property reads them.
            AddElement(new ContainerElement(tagName, value));
        }
    }
}
