/*
 * Reads one tag-value data group from the card and exposes its fields as typed properties.
 * Validate sends a SELECT by application identifier (ISO 7816-4) and records in Valid whether the
 * card answered with an accepted status. Read sends the same command through the base class's
 * ReadData, with SaveTag as the callback. SaveTag turns each raw tag into a readable name and
 * stores it with AddElement, and the getters look those names up in Elements. Each string used in
 * a getter must therefore match the one SaveTag assigns.
 */
using System;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacBcAdmin : TVAbstractContainer
    {
        /// <summary>
        /// Registers SaveTag as the base class's tag callback; Read also passes the same method
        /// explicitly.
        /// </summary>
        public CacBcAdmin()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        /// <summary>
        /// Returns what GetElementAsBytes yields for the name SaveTag assigns to tag 19. The
        /// getters below follow the same pattern, returning either bytes or a string.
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
        /// Returns true; CacPersonnel has the same tag map but selects a different identifier and
        /// returns false.
        /// </summary>
        public override bool Optional { get { return true; } }

        public override void Read(IReader reader)
        {
            // Header 00 A4 04 00 is a SELECT by application identifier, and 07 is the length of
            // the seven identifier bytes that follow. Validate sends the same bytes, so a change
            // must be made in both places.
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x12, 0x01 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x12, 0x01 };
            
            try
            {
                byte[] result = reader.ExchangeAPDU(apdu);

                // Only SW1 is tested: 0x90 (success) or 0x61 (more response
                // bytes available) marks the group as present.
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

            // A response shorter than two bytes throws on the index and lands in the catch, so
            // Valid is false.
            return Valid;
        }

        private void SaveTag(byte[] tag, byte[] value)
        {
            // BitConverter.ToString writes each byte as two uppercase hex digits joined by
            // hyphens. A one-byte tag 0x19 becomes "19", while the two bytes 0x5F, 0x2E would give
            // "5F-2E" and match no case.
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

            // Tags not listed keep their hex text as the element name, so they are still stored
            // but no property reads them.
            AddElement(new ContainerElement(tagName, value));
        }
    }
}
