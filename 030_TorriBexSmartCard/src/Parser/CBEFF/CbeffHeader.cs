using System.IO;
using TorriBex.SmartCard.Parser;
using System;
using TorriBex.SmartCard.Parser.FASCN;

namespace TorriBex.SmartCard.Parser.CBEFF
{
    /// <summary>
    /// Provides strongly type access to CBEFF Header data
    /// </summary>
    public class CbeffHeader
    {
        #region Fields
        private byte patronHeaderVersion = 0;
        private byte signatureBlockHeaderSecurityObject = 0;
        private FormatType bdbFormatType;
        private uint bdbLength = 0;
        private byte biometricDataQuality = 0;
        private byte biometricDataType = 0;
        private ushort signatureBlockLength = 0;
        private byte[] bdbFormatOwner = new byte[2];
        private byte[] biometricCreationDate = new byte[8];
        private byte[] biometricType = new byte[3];
        private byte[] creator = new byte[18];
        private byte[] fascn = new byte[25];
        private byte[] validityPeriod = new byte[16];

        #endregion

        /// <summary>
        /// Instantiats a CbeffHeader
        /// </summary>
        /// <param name="buffer"></param>
        public CbeffHeader(Stream buffer)
        {
            //Patron format 16 bytes (read 1 byte)
            byte[] scratch = new byte[25];
            // Fields are read in the order they sit in the header, and each Read advances the
            // stream, so the steps cannot be reordered. One scratch buffer, sized for the largest
            // field (25 bytes), is reused, and each step uses only its leading bytes. The fields
            // take 84 bytes and the tail 4 more, so the stream ends 88 bytes past where it began
            // (patron offsets 16 to 104).
            buffer.Read(scratch, 0, 1);
            PatronHeaderVersion = scratch[0];
            //Patron format 17 bytes (read 1 byte)
            buffer.Read(scratch, 0, 1);
            SBHSecurityObject = scratch[0];

            //Patron format 18 bytes (read 4 bytes)
            buffer.Read(scratch, 0, 4);
            // Big-endian: bytes 00 00 01 2C give 300 on any machine.
            BDBLength = EndianBitConverter.FromBigEndian.ToUInt32(scratch);

            //Patron format 22 bytes (read 2 bytes)
            buffer.Read(scratch, 0, 2);
            // Only the first two scratch bytes count, so 00 58 gives 88.
            SBLength = EndianBitConverter.FromBigEndian.ToUInt16(scratch);
            //Patron format 24 bytes (read 2 bytes)
            //This is 2 bytes of 0x00
            buffer.Read(scratch, 0, 2);
            // The bytes are copied into the arrays created by the field initializers, so the
            // header keeps its own bytes and does not share the reused scratch buffer.
            Array.Copy(scratch, BDBFormatOwner, 2);
            //Patron format 26 bytes (read 2 bytes)
            buffer.Read(scratch, 0, 2);
            // An enum cast never validates, so a value not named in FormatType is kept as its raw
            // number.
            BDBFormatType = (FormatType)EndianBitConverter.FromBigEndian.ToUInt16(scratch);

            //Patron format 28 bytes (read 8 bytes)
            buffer.Read(scratch, 0, 8);
            Array.Copy(scratch, BiometricCreationDate, 8);

            //Patron format 36 bytes (read 16 bytes)
            buffer.Read(scratch, 0, 16);
            Array.Copy(scratch, ValidityPeriod, 16);

            //Patron format (52 bytes) (read 3 bytes)
            buffer.Read(scratch, 0, 3);
            Array.Copy(scratch, BiometricType, 3);

            //Patron format (55 bytes) (read 1 byte)
            buffer.Read(scratch, 0, 1);
            BiometricDataType = scratch[0];

            //Patron foramt (56 bytes) (read 1 byte)
            buffer.Read(scratch, 0, 1);
            BiometricDataQuality = scratch[0];

            //Patron format (57 bytes) ( read 18 bytes)
            buffer.Read(scratch, 0, 18);
            Array.Copy(scratch, Creator, 18);

            //Patron format (75 bytes) (read 25 bytes)
            buffer.Read(scratch, 0, 25);
            Array.Copy(scratch, FASCN, 25);

            // These 4 trailing bytes are consumed and not stored. Reading them leaves the stream
            // just past the header.
            buffer.Read(scratch, 0, 4);
        }
        /// <summary>
        /// Private Bit Field
        /// </summary>
        public byte[] BDBFormatOwner
        {
            // Getters return the live array and setters accept any length. The sizes in the field
            // initializers hold only until a caller replaces or edits an array.
            get { return bdbFormatOwner; }
            set { bdbFormatOwner = value; }
        }

        /// <summary>
        /// Format Type
        /// </summary>
        public FormatType BDBFormatType
        {
            get { return bdbFormatType; }
            set { bdbFormatType = value; }
        }

        /// <summary>
        /// This field shall contain the length of the entire BDB in bytes. The BDBLength begins  
        /// directly after the Standard Biometric Header (SBH) and extends to the end of the BDB.
        /// As such, it excludes the length of SBH as well as any subsequent SBH or data blocks. 
        /// </summary>
        public uint BDBLength
        {
            get { return bdbLength; }
            set { bdbLength = value; }
        }

        /// <summary>
        /// Biometric creation date
        /// </summary>
        public byte[] BiometricCreationDate
        {
            get { return biometricCreationDate; }
            set { biometricCreationDate = value; }
        }

        /// <summary>
        /// Quality of biometric
        /// </summary>
        public byte BiometricDataQuality
        {
            get { return biometricDataQuality; }
            set { biometricDataQuality = value; }
        }

        /// <summary>
        /// Type of biometric data
        /// </summary>
        public byte BiometricDataType
        {
            get { return biometricDataType; }
            set { biometricDataType = value; }
        }

        /// <summary>
        /// CBEFF Registered area that defines the type of Biometric encoded in the record
        /// </summary>
        public byte[] BiometricType
        {
            get { return biometricType; }
            set { biometricType = value; }
        }

        /// <summary>
        /// The CBEFF_creator is an ASCII field that may be used by the creator to push any string (ASCII text)
        /// into the CBEFF patron header
        /// </summary>
        public byte[] Creator
        {
            get { return creator; }
            set { creator = value; }
        }

        /// <summary>
        /// Card holder unique identifier
        /// </summary>
        public byte[] FASCN
        {
            get { return fascn; }
            set { fascn = value; }
        }

        /// <summary>
        /// Header Version
        /// 
        /// This field shall consist of one byte. The first four bits of this field shall be set to the allowed value of “0000” 
        /// if that is the first Standard Biometric Header (SBH) of a CBEFF Biometric Information Record. If that is not the
        /// first SBH in a CBEFF compliant Biometric Information Record, the first four bits may be any other value except for
        /// the allowed value (i.e., “0000”).
        /// 
        /// If defined by the CBEFF Patron, the second four bits shall be used for version numbering of the 
        /// Standard Biometric Header. If not defined by the Patron format, the second four bits shall be 
        /// set to “0000” indicating version 0 of the CBEFF Standard Biometric Header.
        /// 
        /// NOTE – The first four bits and second four bits of the field PatronHeaderVersion should, in 
        /// combination, allow the receiving software to determine which version of the CBEFF Standard 
        /// Biometric Header is in use and whether any particular header is the first of a block of one or 
        /// more, and is thereby also the header the receiving software shall look at first.
        /// </summary>
        public byte PatronHeaderVersion
        {
            get { return patronHeaderVersion; }
            set { patronHeaderVersion = value; }
        }

        /// <summary>
        /// Sececurity object byte, must be set to 0 per error case 4.16.6683 dated 11/28/2011
        /// </summary>
        public byte SBHSecurityObject
        {
            get { return signatureBlockHeaderSecurityObject; }
            set { signatureBlockHeaderSecurityObject = value; }
        }

        /// <summary>
        /// This field shall contain the length of the entire Standard Biometric Header 
        /// in bytes, including the length of the Signature Block if present. 
        /// </summary>
        public ushort SBLength
        {
            get { return signatureBlockLength; }
            set { signatureBlockLength = value; }
        }

        /// <summary>
        /// Signature data validation start and end dates
        /// </summary>
        public byte[] ValidityPeriod
        {
            get { return validityPeriod; }
            set { validityPeriod = value; }
        }
    }
}
