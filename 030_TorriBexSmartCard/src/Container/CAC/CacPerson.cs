/*
 * Holds the person data group of the card: names, identifiers, dates and codes, read as tag-value
 * pairs after a SELECT by application identifier. Validate checks only SW1 of the SELECT response.
 * Read sends the same command through the base class's ReadData with SaveTag as the callback, and
 * SaveTag renames each known tag before AddElement stores it. The getters read those names back as
 * bytes, strings or nullable dates, so the names in SaveTag and in the getters must stay in step.
 */
using System;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Parser;

namespace TorriBex.SmartCard.Container.CAC
{
    public class CacPerson : TVAbstractContainer
    {
        /// <summary>
        /// Registers SaveTag as the tag callback; Read also passes it directly to ReadData.
        /// </summary>
        public CacPerson()
            : base()
        {
            TagFoundCallback = new TagFound(SaveTag);
        }

        public byte[] BloodTypeCode
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "BloodTypeCode");
            }
        }

        public string CadencyName
        {
            get
            {
                return (string)GetElementAsString(Elements, "CadencyName");
            }
        }

        /// <summary>
        /// The date properties go through GetElementAsDate and return DateTime?. The stored value
        /// is the raw tag bytes, and conversion happens only when the getter runs.
        /// </summary>
        public DateTime? CardExpirationDate
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, "CardExpirationDate");
            }
        }

        public byte[] CardInstanceID
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "CardInstanceID");
            }
        }

        public DateTime? CardIssueDate
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, "CardIssueDate");
            }
        }

        public DateTime? DataExpirationDate
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, "DataExpirationDate");
            }
        }

        public DateTime? DataLoadedDate
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, "DataLoadedDate");
            }
        }

        public DateTime? DateOfBirth
        {
            get
            {
                return (DateTime?)GetElementAsDate(Elements, "DateOfBirth");
            }
        }

        /// <summary>
        /// Reads the element named "EDI_Identifier", which SaveTag assigns to tag 17, not the
        /// element named "PersonalIdentifier".
        /// </summary>
        public string PersonalIdentifier
        {
            get
            {
                return (string)GetElementAsString(Elements, "EDI_Identifier");
            }
        }

        public string FirstName
        {
            get
            {
                return (string)GetElementAsString(Elements, "FirstName");
            }
        }

        public string Gender
        {
            get
            {
                return (string)GetElementAsString(Elements, "Gender");
            }
        }

        public byte[] IdentifierTypeCode
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "IdentifierTypeCode");
            }
        }

        public string LastName
        {
            get
            {
                return (string)GetElementAsString(Elements, "LastName");
            }
        }

        public string MiddleName
        {
            get
            {
                return (string)GetElementAsString(Elements, "MiddleName");
            }
        }

        /// <summary>
        /// Returns false, as do CacPKISign, CacPersonnel and CacTChuid.
        /// </summary>
        public override bool Optional { get { return false; } }

        public byte[] OrganDonor
        {
            get
            {
                return (byte[])GetElementAsBytes(Elements, "OrganDonor");
            }
        }

        /// <summary>
        /// Reads the element named "PersonalIdentifier", which SaveTag assigns to tag 05.
        /// </summary>
        public string SSN
        {
            get
            {
                return (string)GetElementAsString(Elements, "PersonalIdentifier");
            }
        }

        public override void Read(IReader reader)
        {
            // SELECT by application identifier followed by seven identifier bytes. Its last two
            // bytes (02 00) differ from CacPersonnel's (02 01), and that difference picks this
            // group.
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x02, 0x00 };
            ReadData(reader, apdu, new TagFound(SaveTag));
        }

        public override bool Validate(IReader reader)
        {
            byte[] apdu = { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x02, 0x00 };

            try
            {
                // Any exception, including a response too short to index SW1, falls to the catch
                // and sets Valid to false.
                byte[] result = reader.ExchangeAPDU(apdu);

                // An SW1 of 0x90 (success) or 0x61 (more data pending) counts as
                // present; anything else does not.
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
            // Each tag byte becomes two hex digits; for example, 0x06 gives "06", which the switch
            // maps to "DateOfBirth". A multi-byte tag gives hyphen-joined pairs that match no
            // case.
            string tagName = BitConverter.ToString(tag);

            switch (tagName)
            {
                case "01":
                    tagName = "FirstName";
                    break;
                case "02":
                    tagName = "MiddleName";
                    break;
                case "03":
                    tagName = "LastName";
                    break;
                case "04":
                    tagName = "CadencyName";
                    break;
                case "05":
                    tagName = "PersonalIdentifier";
                    break;
                case "06":
                    tagName = "DateOfBirth";
                    break;
                case "07":
                    tagName = "Gender";
                    break;
                case "08":
                    tagName = "IdentifierTypeCode";
                    break;
                case "11":
                    tagName = "BloodTypeCode";
                    break;
                case "17":
                    tagName = "EDI_Identifier";
                    break;
                case "18":
                    tagName = "OrganDonor";
                    break;
                case "62":
                    tagName = "CardIssueDate";
                    break;
                case "63":
                    tagName = "CardExpirationDate";
                    break;
                case "65":
                    tagName = "DataLoadedDate";
                    break;
                case "66":
                    tagName = "DataExpirationDate";
                    break;
                case "67":
                    tagName = "CardInstanceID";
                    break;
            }

            // A tag that matches no case keeps its hex text as its name and is stored anyway,
            // where no getter reads it.
            AddElement(new ContainerElement(tagName, value));
        }
    }
}
