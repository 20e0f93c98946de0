/*
 * Reads the CAC person data set by handing a file-select command and SaveTag to the base ReadData,
 * then exposes the stored elements through typed properties. SaveTag turns each one-byte tag into
 * an element name, and the properties read those names back as bytes, strings or nullable dates
 * through the base helpers. Validate sends the same select on its own and sets Valid from SW1.
 * Element names and property names do not always match: SSN reads the element stored for tag 05,
 * and PersonalIdentifier reads the one stored for tag 17.
 */
using System;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Container.Generic;

namespace TorriBex.SmartCard.Container.CAC
{
    /// <summary>
    /// CAC Person Object
    /// </summary>
    public class CacV262Person : TVAbstractContainer
    {
        #region Constructor / Destructor
        /// <summary>
        /// CAC Person object constructor
        /// </summary>
        public CacV262Person()
            : base()
        {
            // Routes every parsed tag to SaveTag, which fills Elements.
            TagFoundCallback = SaveTag;
        }
        #endregion //Constructor / Destructor
        #region Properties

        /// <summary>
        /// Blood Type Code
        /// </summary>
        public byte[] BloodTypeCode { get { return GetElementAsBytes(Elements, "BloodTypeCode"); } }
        /// <summary>
        /// Cadency Name
        /// </summary>
        public string CadencyName { get { return GetElementAsString(Elements, "CadencyName"); } }
        /// <summary>
        /// Card Expiration Date
        /// </summary>
        public DateTime? CardExpirationDate { get { return GetElementAsDate(Elements, "CardExpirationDate"); } }
        /// <summary>
        /// CardInstanceID
        /// </summary>
        public byte[] CardInstanceID { get { return GetElementAsBytes(Elements, "CardInstanceID"); } }
        /// <summary>
        /// Issue Date
        /// </summary>
        public DateTime? CardIssueDate { get { return GetElementAsDate(Elements, "CardIssueDate"); } }
        /// <summary>
        /// Data xpiration Date
        /// </summary>
        public DateTime? DataExpirationDate { get { return GetElementAsDate(Elements, "DataExpirationDate"); } }
        /// <summary>
        /// Data Loaded Date
        /// </summary>
        public DateTime? DataLoadedDate { get { return GetElementAsDate(Elements, "DataLoadedDate"); } }
        /// <summary>
        /// Date of Birth
        /// </summary>
        public DateTime? DateOfBirth { get { return GetElementAsDate(Elements, "DateOfBirth"); } }    
        /// <summary>
        /// PersonalIdentifier
        /// </summary>
        public string PersonalIdentifier { get { return GetElementAsString(Elements, "EDI_Identifier"); } }
        /// <summary>
        /// First Name
        /// </summary>
        public string FirstName { get { return GetElementAsString(Elements, "FirstName"); } }
        /// <summary>
        /// Sex
        /// </summary>
        public string Gender { get { return GetElementAsString(Elements, "Gender"); } }
        /// <summary>
        /// IdentityTypeCode
        /// </summary>
        public byte[] IdentifierTypeCode { get { return GetElementAsBytes(Elements, "IdentifierTypeCode"); } }
        /// <summary>
        /// Last Name
        /// </summary>
        public string LastName { get { return GetElementAsString(Elements, "LastName"); } }
        /// <summary>
        /// Middle Name
        /// </summary>
        public string MiddleName { get { return GetElementAsString(Elements, "MiddleName"); } }
        /// <summary>
        /// Not optional
        /// </summary>
        public override bool Optional { get { return false; } }
        /// <summary>
        /// Organ Donor
        /// </summary>
        public byte[] OrganDonor { get { return GetElementAsBytes(Elements, "OrganDonor"); } }
        /// <summary>
        /// SSN
        /// </summary>
        public string SSN { get { return GetElementAsString(Elements, "PersonalIdentifier"); } }
        #endregion

        #region TLVAbstractContainer Overloads

        /// <summary>
        /// Performs Data Set Read
        /// </summary>
        public override void Read(IReader reader)
        {
            // Validate sends this same command, so the two arrays must be changed together.
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x00 };
            ReadData(reader, selFile, SaveTag);
        }
        /// <summary>
        /// Performs validation check against the dataset
        /// </summary>
        public override bool Validate(IReader reader)
        {
            // Same select as Read, but the response is only inspected for its status, not parsed.
            byte[] selFile = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x00 };
            try
            {
                // Only SW1 is checked. An empty response throws and is caught
                // as invalid.
                byte[] response = reader.ExchangeAPDU(selFile);
                // SW1 of 0x90 or 0x61 counts as valid; SW2 is ignored.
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
                // A null or one-byte response throws on indexing and lands here as not valid.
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
            // Each tag is one byte, so the name is two hex digits, e.g. {0x62} gives "62", which
            // is stored as CardIssueDate and read back through GetElementAsDate.
            string name = BitConverter.ToString(tag);
            switch (name)
            {
                // Tags 01 to 04 are the name parts, returned as strings by their properties.
                case "01":
                    name = "FirstName";
                    break;
                case "02":
                    name = "MiddleName";
                    break;
                case "03":
                    name = "LastName";
                    break;
                case "04":
                    name = "CadencyName";
                    break;
                // Stored as "PersonalIdentifier", which the SSN property reads; the
                // PersonalIdentifier property reads "EDI_Identifier" from tag 17 instead.
                case "05":
                    name = "PersonalIdentifier";
                    break;
                // Kept raw here and converted only when the DateOfBirth property is read.
                case "06":
                    name = "DateOfBirth";
                    break;
                case "07":
                    name = "Gender";
                    break;
                // IdentifierTypeCode, BloodTypeCode and OrganDonor stay raw byte arrays for their
                // properties.
                case "08":
                    name = "IdentifierTypeCode";
                    break;
                case "11":
                    name = "BloodTypeCode";
                    break;
                // Tag 17 is the element behind the PersonalIdentifier property.
                case "17":
                    name = "EDI_Identifier";
                    break;
                case "18":
                    name = "OrganDonor";
                    break;
                // Tags 62, 63, 65 and 66 are the four dates exposed as DateTime? properties; tag
                // 64 has no case and would be stored as "64".
                case "62":
                    name = "CardIssueDate";
                    break;
                case "63":
                    name = "CardExpirationDate";
                    break;
                case "65":
                    name = "DataLoadedDate";
                    break;
                case "66":
                    name = "DataExpirationDate";
                    break;
                // CardInstanceID is the only tag in the 6x range kept as bytes.
                case "67":
                    name = "CardInstanceID";
                    break;
            }
            // An unmapped tag is still added under its hex string, so no parsed value is dropped.
            AddElement(new ContainerElement(name, value));
        }
        #endregion
    }
}
