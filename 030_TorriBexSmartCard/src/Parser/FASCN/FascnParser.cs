using System;
using System.Collections.Generic;
using System.IO;
using TorriBex.SmartCard.Parser.CBEFF;
using BKSystem.IO;
using System.Security.Cryptography;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Parser.FASCN
{
    /// <summary>
    /// Class used to parse FASCN data.
    /// </summary>
    public sealed class FascnParser
    {
        /// <summary>
        /// FASCN to BCD list
        /// </summary>
        static Dictionary<byte, char> packedBCDMapping = null;

        /// <summary>
        /// Initializes the packed BCD mapping
        /// </summary>
        static FascnParser()
        {
            // Each key is one 5-bit symbol as produced by Run. Any symbol not listed decodes to a
            // space in GetBCDwParityChar.
            packedBCDMapping = new Dictionary<byte, char>();
            packedBCDMapping.Add(0x01, '0');
            packedBCDMapping.Add(0x10, '1');
            packedBCDMapping.Add(0x08, '2');
            packedBCDMapping.Add(0x19, '3');
            packedBCDMapping.Add(0x04, '4');
            packedBCDMapping.Add(0x15, '5');
            packedBCDMapping.Add(0x0D, '6');
            packedBCDMapping.Add(0x1C, '7');
            packedBCDMapping.Add(0x02, '8');
            packedBCDMapping.Add(0x13, '9');
            packedBCDMapping.Add(0x1A, 'S');
            packedBCDMapping.Add(0x16, 'F');
            packedBCDMapping.Add(0x1F, 'E');
        }

        /// <summary>
        /// Parses FASCN data
        /// </summary>
        /// <param name="buffer">the data buffer to parse</param>
        public static FascnData Parse(byte[] buffer)
        {
            using (MemoryStream ms = new MemoryStream(buffer))
            {
                return Parse(ms);
            }
        }

        /// <summary>
        /// Parses FASCN data
        /// </summary>
        /// <param name="buffer">the data buffer to parse</param>
        public static FascnData Parse(Stream buffer)
        {
            // 25 bytes are 200 bits, which is 40 five-bit symbols. The fields below read symbols 0
            // to 37 and never touch the last two. The check counts the whole stream length,
            // whatever the current position.
            if (buffer.Length < 25)
            {
                throw new ParserException(Resource.FASCNInvalidLengthParseException);
            }
            FascnData data = new FascnData();

            int index = 0;
            //Read in the whole bitestream
            byte[] rawData = new byte[buffer.Length];
            // This reads from the current position to the end. The rewind that follows is needed
            // because the stream is now exhausted.
            buffer.Read(rawData, 0, rawData.Length);
            //Reset the stream to the beginning for upstream users
            buffer.Seek(0, SeekOrigin.Begin);

            data.RawValue = rawData;
            // Built after the rewind so that it is given the stream at its start.
            byte[] convertedData = Run(new BitStream(buffer));
            //Beginning sentinel
            index++;
            // Symbol 0 was skipped as the start sentinel, so the agency is symbols 1 to 4.
            data.AgencyIdentifier = GetBCDwParityChar(convertedData[index++]) +
                    GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]);

            // Separator symbols are decoded and discarded. The fields then follow at 6–9 (system),
            // 11–16 (credential), 18 (series), 20 (issue), 22–31 (person), 32 (category), 33–36
            // (organization) and 37 (association).
            GetBCDwParityChar(convertedData[index++]);

            data.SystemCode = GetBCDwParityChar(convertedData[index++]) +
                GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]);

            GetBCDwParityChar(convertedData[index++]);
            data.CredentialNumber = GetBCDwParityChar(convertedData[index++]) +
                    GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) +
                GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]);

            GetBCDwParityChar(convertedData[index++]);
            data.CredentialSeries = GetBCDwParityChar(convertedData[index++]);

            //SEPARATOR
            GetBCDwParityChar(convertedData[index++]);
            data.IndividualCredentialIssue = GetBCDwParityChar(convertedData[index++]);

            //SEPARATOR
            GetBCDwParityChar(convertedData[index++]);
            data.PersonIdentifier = GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) +
                GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) +
                GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) +
                GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]);


            // int.Parse throws FormatException when the symbol is a letter or unmapped (a space).
            // The enum cast keeps any digit, whether or not the enum names it.
            data.OrganizationCategory = (OrganizationCategory)int.Parse(GetBCDwParityChar(convertedData[index++]));
            data.OrganizationalIdentifier = GetBCDwParityChar(convertedData[index++]) +
                   GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]) + GetBCDwParityChar(convertedData[index++]);


            data.PersonOrgAssociation = (POACodes)int.Parse(GetBCDwParityChar(convertedData[index++]));


            return data;
        }

        /// <summary>
        /// An unmapped symbol returns a space instead of failing, so digit fields may contain
        /// spaces.
        /// </summary>
        static string GetBCDwParityChar(byte item)
        {
            char output = ' ';
            if (packedBCDMapping.ContainsKey(item))
            {
                output = (char)packedBCDMapping[item];
            }
            return output.ToString();
        }

        /// <summary>
        /// Convert packed BCD to wBCD
        /// -------------------------
        /// Definitions:
        /// packed BCD data - 8421 encoded decimal digits packed into 5 bits: 8421PPPP
        /// 
        /// FASCN uses an old standard, "BCD PLUS".  BCD PLUS is five bits for each symbol
        /// but includes an added parity bit to make the function work.  The parity bit is
        /// kept and the data is returned in WBCD.  WBCD is described below.
        /// 
        /// Identical to BCD, but every fourth bit is a parity bit making 4 bit BCD into a
        /// 5 bit encoded symbol.  Some algorithms require this type of encoding so they 
        /// can apply an error detection mechanism.
        /// </summary>
        /// <param name="data">the buffer to convert</param>
        static byte[] Run(BKSystem.IO.BitStream data)
        {
            List<byte> bcdValues = new List<byte>();
            //The iterations
            long NoIterations = data.Length / 5;
            // Symbol n is taken by shifting the stream left by 5 * n bits, so n = 3 reads from bit
            // 15. Integer division drops trailing bits that do not fill a whole symbol.
            for (long iteration = 0; iteration < NoIterations; iteration++)
            {
                // Shift left for a new packed BCD val
                BitStream newBitBuffer = data.ShiftLeft(5 * iteration);

                // Grab the first 5 bits of this bit array
                UInt32 newBitValue = 0;

                //Read the byte
                newBitValue = (UInt32)newBitBuffer.ReadByte();
                // ReadByte gives the next 8 bits, and shifting right by 3 keeps the top 5, so
                // 10101011 becomes 10101.
                newBitValue = (newBitValue >> 3);
                bcdValues.Add((byte)newBitValue);
            }

            return bcdValues.ToArray();
        }
    }
}
