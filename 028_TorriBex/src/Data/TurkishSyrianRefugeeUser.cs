/*
 * Holds one person's enrollment data read from a NIST file and turns it into other forms.
 * ReadNistData clears the object, sets Type from the type-1 record's TOT, copies type-2
 * user-defined fields into string properties and relatives, and takes the photo from a type-10
 * record. GetUserObject maps a few of those properties into a new User. GetSmartCardImageData and
 * GetSmartCardDemographicData build BER-style tag-length-value byte blocks through EncodeTag and
 * EncodeRelatives. All methods share the instance's properties, so the encoders reflect whatever
 * the last read or direct assignment left there.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Globalization;
using TorriBex.NIST;
using TorriBex.NIST.Record;

namespace TorriBex.Data
{
    public class TurkishSyrianRefugeeUser
    {
        #region Constructor

        public TurkishSyrianRefugeeUser()
        {
            // Relatives is created here so that the Add call in ReadNistData and the Clear call in
            // ClearData can use it without a null check.
            Relatives = new List<TurkishSyrianRefugeeRelative>();
        }

        #endregion

        #region Properties

        #region Shared

        /// <summary>
        /// The string properties are filled by ReadNistData from type-2 fields 2.8001 onward, one
        /// field per property, and reset to empty strings by ClearData; the encoders skip any that
        /// are null or empty.
        /// </summary>
        public string ID { get; set; }
        public string LastName { get; set; }
        public string FirstName { get; set; }
        public string FatherName { get; set; }
        public string MotherName { get; set; }
        public string PlaceOfBirth { get; set; }
        public string DateOfBirth { get; set; }
        public string MaritalStatus { get; set; }
        public string Gender { get; set; }
        public string Religion { get; set; }
        public string DateOfEntrance { get; set; }
        public string Profession { get; set; }
        public string ContainerNumber { get; set; }
        public string CampName { get; set; }
        public string InterviewNotes { get; set; }
        public string NameOfOfficerInCharge { get; set; }
        public string NameOfTranslater { get; set; }
        public string NameOfInformant { get; set; }
        /// <summary>
        /// Holds one entry per 2.8025 field read, in record order; EncodeRelatives writes them in
        /// that same order.
        /// </summary>
        public List<TurkishSyrianRefugeeRelative> Relatives { get; set; }
        public string Nationality { get; set; }        
        public string Province { get; set; }                
        public string FamilyID { get; set; }
        public string FamilyMemberType { get; set; }
        public string SurnameOfOfficerInCharge { get; set; }
        public string SurnameOfTranslater { get; set; }
        public string SurnameOfInformant { get; set; }
        public string Job { get; set; }
        public string Organization { get; set; }        
        public string PersonalID { get; set; }
        /// <summary>
        /// EnrollmentLocation, RefugeTownCounty, RefugeCity and BarcodeValue are read from the NIST
        /// record but are not written by either smart card encoder.
        /// </summary>
        public string EnrollmentLocation { get; set; }
        public string RefugeTownCounty { get; set; }
        public string RefugeCity { get; set; }
        public string BarcodeValue { get; set; }

        /// <summary>
        /// Holds the bytes of the first type-10 record whose POS is "F". It is null when there is
        /// none, and then the image block has no 0x80 element.
        /// </summary>
        public byte[] Image { get; set; }

        /// <summary>
        /// Stays AdultRefugee unless the type-1 TOT matches REFC or EMP.
        /// </summary>
        public UserType Type { get; set; }

        #endregion

        #endregion

        #region Methods

        #region Nist

        #region ReadNistData

        /// <summary>
        /// Wraps the bytes in a MemoryStream, which is disposed once the stream overload returns.
        /// </summary>
        public void ReadNistData(byte[] data)
        {
            using (var stream = new MemoryStream(data))
                ReadNistData(stream);
        }

        /// <summary>
        /// Opens an existing file read-only; with FileMode.Open a missing file throws before any
        /// state is cleared.
        /// </summary>
        public void ReadNistData(string path)
        {
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read))
                ReadNistData(stream);
        }

        public void ReadNistData(Stream stream)
        {
            // Clearing first means a field absent from this record ends up empty rather than
            // keeping a value from an earlier read, and Relatives does not collect entries across
            // reads.
            ClearData();

            var nist = new NistData();
            nist.Read(stream);


            // This default also holds when there is no type-1 record or when TOT is any value
            // other than the two matched below.
            Type = UserType.AdultRefugee;
            // Only the first type-1 record is examined. The as-cast gives null if that record is
            // not a Type1Record, and the default type is then kept.
            var type1record = nist.Records.Where(record => record.TYPE == 1).FirstOrDefault() as Type1Record;
            if (type1record != null)
            {
                // The comparison ignores case, so "refc" or "Emp" also match.
                if (string.Compare(type1record.TOT, "REFC", StringComparison.InvariantCultureIgnoreCase) == 0)
                    Type = UserType.ChildRefugee;
                else if (string.Compare(type1record.TOT, "EMP", StringComparison.InvariantCultureIgnoreCase) == 0)
                    Type = UserType.Employee;
            }

            //User data
            var type2record = nist.Records.Where(record => record.TYPE == 2).FirstOrDefault() as AsciiRecord;
            // Each known tag sets one property from Data[0][0], and unknown tags are skipped. If a
            // tag appeared twice, the later field would overwrite the earlier one.
            foreach (var field in type2record.FIELDS)
            {
                if (field.Field == "2.8001")
                    ID = field.Data[0][0];
                else if (field.Field == "2.8002")
                    LastName = field.Data[0][0];
                else if (field.Field == "2.8003")
                    FirstName = field.Data[0][0];
                else if (field.Field == "2.8004")
                    FatherName = field.Data[0][0];
                else if (field.Field == "2.8005")
                    MotherName = field.Data[0][0];
                else if (field.Field == "2.8006")
                    PlaceOfBirth = field.Data[0][0];
                else if (field.Field == "2.8007")
                    DateOfBirth = field.Data[0][0];
                else if (field.Field == "2.8008")
                    MaritalStatus = field.Data[0][0];
                else if (field.Field == "2.8009")
                    Gender = field.Data[0][0];
                else if (field.Field == "2.8010")
                    Religion = field.Data[0][0];
                else if (field.Field == "2.8011")
                    DateOfEntrance = field.Data[0][0];
                else if (field.Field == "2.8012")
                    Profession = field.Data[0][0];
                else if (field.Field == "2.8013")
                    ContainerNumber = field.Data[0][0];
                else if (field.Field == "2.8014")
                    CampName = field.Data[0][0];
                else if (field.Field == "2.8021")
                    InterviewNotes = field.Data[0][0];
                else if (field.Field == "2.8022")
                    NameOfOfficerInCharge = field.Data[0][0];
                else if (field.Field == "2.8023")
                    NameOfTranslater = field.Data[0][0];
                else if (field.Field == "2.8024")
                    NameOfInformant = field.Data[0][0];
                else if (field.Field == "2.8025")
                {
                    // A relative takes the first four entries of Data[0] in order: name, surname,
                    // camp name and relation type. Each 2.8025 field appends one more entry.
                    var relative = new TurkishSyrianRefugeeRelative();
                    relative.RelativeName = field.Data[0][0];
                    relative.RelativeSurname = field.Data[0][1];
                    relative.RelativeCampName = field.Data[0][2];
                    relative.RelativeType = field.Data[0][3];
                    Relatives.Add(relative);
                }
                else if (field.Field == "2.8026")
                    Nationality = field.Data[0][0];
                else if (field.Field == "2.8027")
                    Province = field.Data[0][0];                
                else if (field.Field == "2.8028")
                    FamilyID = field.Data[0][0];
                else if (field.Field == "2.8029")
                    FamilyMemberType = field.Data[0][0];
                else if (field.Field == "2.8030")
                    SurnameOfOfficerInCharge = field.Data[0][0];
                else if (field.Field == "2.8031")
                    SurnameOfTranslater = field.Data[0][0];
                else if (field.Field == "2.8032")
                    SurnameOfInformant = field.Data[0][0];
                else if (field.Field == "2.8054")
                    Job = field.Data[0][0];
                else if (field.Field == "2.8055")
                    Organization = field.Data[0][0];
                else if (field.Field == "2.8056")
                    PersonalID = field.Data[0][0];
                else if (field.Field == "2.8071")
                    EnrollmentLocation = field.Data[0][0];
                else if (field.Field == "2.8072")
                    RefugeCity = field.Data[0][0];
                else if (field.Field == "2.8077")
                    RefugeTownCounty = field.Data[0][0];
                else if (field.Field == "2.8078")
                    BarcodeValue = field.Data[0][0];
            }
            //User photo
            var type10records = nist.Records.Where(record => record.TYPE == 10);
            // Type-10 records are scanned in file order; any that are not Type10Record instances
            // fail the cast and are skipped.
            foreach (var t10record in type10records)
            {
                var type10record = t10record as Type10Record;
                if (type10record != null
                    && type10record.POS == "F")
                {
                    Image = type10record.DATA;
                    break; // This photo belongs to the current object
                }
            }
        }

        #endregion

        #region Get objects

        /// <summary>
        /// Builds a new User with only the id, names, gender and birthday mapped. Every other User
        /// property keeps its constructor default.
        /// </summary>
        public User GetUserObject()
        {
            var user = new User();
            // A fresh Guid is made on every call, so two calls for the same person give different
            // Ids.
            user.Id = Guid.NewGuid();
            user.PanelUserID = ID;
            user.FirstName = FirstName;
            user.LastName = LastName;
            user.Gender = Gender;
            try
            {
                // DateOfBirth must be eight digits in day, month, year order: "05031990" gives 5
                // March 1990. An empty, null or malformed value throws, the catch discards the
                // error, and Birthday stays null.
                user.Birthday = DateTime.ParseExact(DateOfBirth, "ddMMyyyy", CultureInfo.InvariantCulture);
            }
            catch { }
            return user;
        }
        #endregion

        #region GetSmartCardData & ClearData

        /// <summary>
        /// Returns tag 0x31 around an optional 0x80 element that holds the photo, each with a BER
        /// length prefix built by inserting bytes at the front. Lengths use the short form below
        /// 128, 0x81 plus one byte up to 255, and 0x82 plus high and low bytes above that. A
        /// 300-byte photo gives 80 82 01 2C, and the 304-byte content then gives 31 82 01 30. With
        /// no photo, or one of 45000 bytes or more, the result is just 31 00.
        /// </summary>
        public byte[] GetSmartCardImageData()
        {
            var data = new List<byte>();
            // The 45000-byte limit keeps the photo length within the two-byte form. The outer
            // length, at most four bytes larger, also fits.
            if (Image != null
                && Image.Length < 45000)
            {
                data.AddRange(Image);
                var length = data.Count();

                // https://en.wikipedia.org/wiki/X.690#BER_encoding
                if (length < 128)
                    data.Insert(0, (byte)length);
                else if (length < 256)
                {
                    data.Insert(0, (byte)length);
                    data.Insert(0, (byte)0x81);
                }
                else
                {
                    // Bytes go in at index 0, so the low byte is inserted first and the high byte
                    // and 0x82 land ahead of it, giving 82, high, low.
                    data.Insert(0, (byte)(length % 256));
                    data.Insert(0, (byte)(length / 256));
                    data.Insert(0, (byte)0x82);
                }
                data.Insert(0, (byte)0x80); //Image tag
            }
            // The outer length counts the whole image element, including its tag and length bytes.
            var len = data.Count();
            if (len < 128)
                data.Insert(0, (byte)len);
            else if (len < 256)
            {
                data.Insert(0, (byte)len);
                data.Insert(0, (byte)0x81);
            }
            else
            {
                data.Insert(0, (byte)(len % 256));
                data.Insert(0, (byte)(len / 256));
                data.Insert(0, (byte)0x82);
            }
            data.Insert(0, (byte)0x31); //Photo file constant tag(Constant: 49 = 0x31)
            return data.ToArray();
        }

        /// <summary>
        /// Emits each non-empty property as a context tag from 0x80 to 0x9B in the fixed order
        /// below, then the relatives block, all wrapped in tag 0x31 with a BER length. Values are
        /// UTF-8, so lengths count bytes, not characters: ID "A12" becomes 80 03 41 31 32, while
        /// each two-byte letter adds two to the length. A null or empty property leaves its tag out
        /// entirely, and with nothing set and no relatives the result is 31 00.
        /// </summary>
        public byte[] GetSmartCardDemographicData()
        {
            var data = new List<byte>();
            if (!string.IsNullOrEmpty(ID))
                data.AddRange(EncodeTag(0x80, Encoding.UTF8.GetBytes(ID))); //ID tag
            if (!string.IsNullOrEmpty(FirstName))
                data.AddRange(EncodeTag(0x81, Encoding.UTF8.GetBytes(FirstName))); //First name tag
            if (!string.IsNullOrEmpty(LastName))
                data.AddRange(EncodeTag(0x82, Encoding.UTF8.GetBytes(LastName))); //Surname tag
            if (!string.IsNullOrEmpty(FatherName))
                data.AddRange(EncodeTag(0x83, Encoding.UTF8.GetBytes(FatherName))); //Father name tag
            if (!string.IsNullOrEmpty(MotherName))
                data.AddRange(EncodeTag(0x84, Encoding.UTF8.GetBytes(MotherName))); //Mother name tag
            if (!string.IsNullOrEmpty(FamilyID))
                data.AddRange(EncodeTag(0x85, Encoding.UTF8.GetBytes(FamilyID))); //Family identifier tag
            if (!string.IsNullOrEmpty(FamilyMemberType))
                data.AddRange(EncodeTag(0x86, Encoding.UTF8.GetBytes(FamilyMemberType))); //Family member type tag
            if (!string.IsNullOrEmpty(Gender))
                data.AddRange(EncodeTag(0x87, Encoding.UTF8.GetBytes(Gender))); //Gender tag
            if (!string.IsNullOrEmpty(Religion))
                data.AddRange(EncodeTag(0x88, Encoding.UTF8.GetBytes(Religion))); //Religion tag
            if (!string.IsNullOrEmpty(MaritalStatus))
                data.AddRange(EncodeTag(0x89, Encoding.UTF8.GetBytes(MaritalStatus))); //Marital status tag
            if (!string.IsNullOrEmpty(Nationality))
                data.AddRange(EncodeTag(0x8A, Encoding.UTF8.GetBytes(Nationality))); //Nationality tag
            if (!string.IsNullOrEmpty(Province))
                data.AddRange(EncodeTag(0x8B, Encoding.UTF8.GetBytes(Province))); //Province tag
            if (!string.IsNullOrEmpty(PlaceOfBirth))
                data.AddRange(EncodeTag(0x8C, Encoding.UTF8.GetBytes(PlaceOfBirth))); //Place of birth tag
            if (!string.IsNullOrEmpty(DateOfBirth))
                data.AddRange(EncodeTag(0x8D, Encoding.UTF8.GetBytes(DateOfBirth))); //Date of birth tag
            if (!string.IsNullOrEmpty(Profession))
                data.AddRange(EncodeTag(0x8E, Encoding.UTF8.GetBytes(Profession))); //Profession tag
            if (!string.IsNullOrEmpty(DateOfEntrance))
                data.AddRange(EncodeTag(0x8F, Encoding.UTF8.GetBytes(DateOfEntrance)));  //Date of entrance tag
            if (!string.IsNullOrEmpty(CampName))
                data.AddRange(EncodeTag(0x90, Encoding.UTF8.GetBytes(CampName))); //Camp name tag
            if (!string.IsNullOrEmpty(ContainerNumber))
                data.AddRange(EncodeTag(0x91, Encoding.UTF8.GetBytes(ContainerNumber))); //Container number tag
            if (!string.IsNullOrEmpty(NameOfOfficerInCharge))
                data.AddRange(EncodeTag(0x92, Encoding.UTF8.GetBytes(NameOfOfficerInCharge))); //Officer in charge name tag
            if (!string.IsNullOrEmpty(SurnameOfOfficerInCharge))
                data.AddRange(EncodeTag(0x93, Encoding.UTF8.GetBytes(SurnameOfOfficerInCharge))); //Officer in charge surname tag
            if (!string.IsNullOrEmpty(NameOfTranslater))
                data.AddRange(EncodeTag(0x94, Encoding.UTF8.GetBytes(NameOfTranslater))); //Translator name tag
            if (!string.IsNullOrEmpty(SurnameOfTranslater))
                data.AddRange(EncodeTag(0x95, Encoding.UTF8.GetBytes(SurnameOfTranslater))); //Translator surname tag
            if (!string.IsNullOrEmpty(NameOfInformant))
                data.AddRange(EncodeTag(0x96, Encoding.UTF8.GetBytes(NameOfInformant))); //Informant name tag
            if (!string.IsNullOrEmpty(SurnameOfInformant))
                data.AddRange(EncodeTag(0x97, Encoding.UTF8.GetBytes(SurnameOfInformant))); //Informant surname tag
            if (!string.IsNullOrEmpty(InterviewNotes))
                data.AddRange(EncodeTag(0x98, Encoding.UTF8.GetBytes(InterviewNotes))); //Interview notes tag
            if (!string.IsNullOrEmpty(PersonalID))
                data.AddRange(EncodeTag(0x99, Encoding.UTF8.GetBytes(PersonalID))); //Personal Identifier tag
            if (!string.IsNullOrEmpty(Organization))
                data.AddRange(EncodeTag(0x9A, Encoding.UTF8.GetBytes(Organization))); //Organization tag
            if (!string.IsNullOrEmpty(Job))
                data.AddRange(EncodeTag(0x9B, Encoding.UTF8.GetBytes(Job))); //Job tag
            // Adds nothing when Relatives is empty.
            data.AddRange(EncodeRelatives());
            var len = data.Count();
            if (len < 128)
                data.Insert(0, (byte)len);
            else if (len < 256)
            {
                data.Insert(0, (byte)len);
                data.Insert(0, (byte)0x81);
            }
            else
            {
                data.Insert(0, (byte)(len % 256));
                data.Insert(0, (byte)(len / 256));
                data.Insert(0, (byte)0x82);
            }
            //Refugee Demographic Data constant tag (49 = 0x31)
            data.Insert(0, (byte)0x31);
            return data.ToArray();
        }

        /// <summary>
        /// Resets every property: strings become empty, Relatives is emptied in place, Image
        /// becomes null and Type becomes AdultRefugee. Relatives must be non-null, as the
        /// constructor leaves it.
        /// </summary>
        public void ClearData()
        {
            ID = string.Empty;
            FirstName = string.Empty;
            LastName = string.Empty;
            FatherName = string.Empty;
            MotherName = string.Empty;
            PlaceOfBirth = string.Empty;
            DateOfBirth = string.Empty;
            MaritalStatus = string.Empty;
            Gender = string.Empty;
            Religion = string.Empty;
            DateOfEntrance = string.Empty;
            Profession = string.Empty;
            ContainerNumber = string.Empty;
            CampName = string.Empty;
            InterviewNotes = string.Empty;
            NameOfOfficerInCharge = string.Empty;
            NameOfTranslater = string.Empty;
            NameOfInformant = string.Empty;
            Relatives.Clear();
            Nationality = string.Empty;        
            Province = string.Empty;        
            FamilyID = string.Empty;
            FamilyMemberType = string.Empty;
            SurnameOfOfficerInCharge = string.Empty;
            SurnameOfTranslater = string.Empty;
            SurnameOfInformant = string.Empty;
            Job = string.Empty;
            Organization = string.Empty;
            PersonalID = string.Empty;
            Image = null;
            Type = UserType.AdultRefugee;
            RefugeCity = string.Empty;
            RefugeTownCounty = string.Empty;
            EnrollmentLocation = string.Empty;
            BarcodeValue = string.Empty;
        }

        #endregion

        #region TLV encoding methods

        /// <summary>
        /// Returns the tag, a BER length and the value bytes, using the same three length forms as
        /// the other encoders. A 200-byte value gives the tag, 81, C8, then the value.
        /// </summary>
        private byte[] EncodeTag(byte tag, byte[] value)
        {
            var data = new List<byte>();

            data.AddRange(value);
            var length = data.Count();

            // https://en.wikipedia.org/wiki/X.690#BER_encoding
            if (length < 128)
                data.Insert(0, (byte)length);
            else if (length < 256)
            {
                data.Insert(0, (byte)length);
                data.Insert(0, (byte)0x81);
            }
            else
            {
                data.Insert(0, (byte)(length % 256));
                data.Insert(0, (byte)(length / 256));
                data.Insert(0, (byte)0x82);
            }
            data.Insert(0, tag);

            return data.ToArray();
        }

        /// <summary>
        /// Builds a 0xBC element holding one 0x31 set per relative. Each set has 0x80 name, 0x81
        /// surname, 0x82 camp name and 0x83 relation type for the non-empty parts. A relative with
        /// all four parts empty still yields 31 00. With no relatives the method returns an empty
        /// array, so no 0xBC element appears in the demographic data.
        /// </summary>
        private byte[] EncodeRelatives()
        {
            var data = new List<byte>();

            if (Relatives.Count > 0)
            {
                foreach (var relative in Relatives)
                {
                    // Each relative is encoded on its own list so its set length can be prefixed
                    // before it joins the others.
                    var relData = new List<byte>();
                    if (!string.IsNullOrEmpty(relative.RelativeName))
                        relData.AddRange(EncodeTag(0x80, Encoding.UTF8.GetBytes(relative.RelativeName))); //Name tag
                    if (!string.IsNullOrEmpty(relative.RelativeSurname))
                        relData.AddRange(EncodeTag(0x81, Encoding.UTF8.GetBytes(relative.RelativeSurname))); //Surname tag
                    if (!string.IsNullOrEmpty(relative.RelativeCampName))
                        relData.AddRange(EncodeTag(0x82, Encoding.UTF8.GetBytes(relative.RelativeCampName))); //Camp name tag
                    if (!string.IsNullOrEmpty(relative.RelativeType))
                        relData.AddRange(EncodeTag(0x83, Encoding.UTF8.GetBytes(relative.RelativeType))); //Relation type tag
                    var len = relData.Count();
                    if (len < 128)
                        relData.Insert(0, (byte)len);
                    else if (len < 256)
                    {
                        relData.Insert(0, (byte)len);
                        relData.Insert(0, (byte)0x81);
                    }
                    else
                    {
                        relData.Insert(0, (byte)(len % 256));
                        relData.Insert(0, (byte)(len / 256));
                        relData.Insert(0, (byte)0x82);
                    }
                    //Refugee Relative Demographic Data constant tag (49 = 0x31)
                    relData.Insert(0, (byte)0x31);
                    data.AddRange(relData);
                }
                // The 0xBC length covers all the concatenated relative sets.
                var length = data.Count();

                if (length < 128)
                    data.Insert(0, (byte)length);
                else if (length < 256)
                {
                    data.Insert(0, (byte)length);
                    data.Insert(0, (byte)0x81);
                }
                else
                {
                    data.Insert(0, (byte)(length % 256));
                    data.Insert(0, (byte)(length / 256));
                    data.Insert(0, (byte)0x82);
                }
                data.Insert(0, (byte)0xBC);//Related Refugee Individuals tag(Constant: 188 = 0xBC) 
            }
            return data.ToArray();
        }

        #endregion

        #endregion

        #region Custom

        /// <summary>
        /// Holds the parts of one 2.8025 field. Because this is a struct, entries in Relatives are
        /// values, and changing a copy read from the list does not change the list.
        /// </summary>
        public struct TurkishSyrianRefugeeRelative
        {
            public string RelativeName { get; set; }
            public string RelativeSurname { get; set; }
            public string RelativeCampName { get; set; }
            public string RelativeType { get; set; }
        }

        public enum UserType
        {
            AdultRefugee = 0,
            ChildRefugee = 1,
            Employee = 2
        }
        #endregion

        #endregion
    }
}
