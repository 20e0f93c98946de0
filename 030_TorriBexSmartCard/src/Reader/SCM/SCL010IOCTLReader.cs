using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.SCM
{
    /// <summary>
    /// The same command set as SCL010Reader, sent through IOCTLReader instead of PCSCReader;
    /// changes made to one class probably belong in the other as well.
    /// </summary>
    public class SCL010IOCTLReader : IOCTLReader, IMifareStandardReader, IMifareDESFireReader
    {
        #region Constructor methods

        public SCL010IOCTLReader()
            : base()
        { }

        public SCL010IOCTLReader(String readerName)
            : base(readerName)
        { }
        #endregion

        #region Public methods

        /// <summary>
        /// Gets the serial number of the card on the reader.
        /// </summary>
        /// <returns>The card serial number.</returns>
        public byte[] GetCardSerialNumber()
        {
            //Construct the APDU to retrieve the card serial number.
            byte[] command = { 0xFF, 0xCA, 0x00, 0x00, 0x00 };

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command);

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.GetSerialNumberException);

            //Get the serial number from the response returned from the card. Strip off the SW1
            //and SW2 bytes
            return response.Take(response.Length-2).ToArray();
        }
        #endregion

        #region IMifareStandardReader Members

        /// <summary>
        /// The address goes big-endian into bytes 6 and 7; for example, 0x0104 becomes 0x01, 0x04.
        /// </summary>
        void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
        {
            //Construct the APDU to authentication operation.
            byte[] command = { 0xFF, 0x86, 0x00, 0x00, 0x05, 0x01, 0x00, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB - Key block 0
            command[6] = (byte)((address >> 8) & 0xFF);
            // Byte 5 stays 0x01 ahead of the address, and Lc at byte 4 counts the five data bytes.
            command[7] = (byte)(address & 0xFF);

            //Key security type
            command[8] = keyType;

            //Key number
            command[9] = keyNumber;

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command);

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareAuthenticationException);
        }

        byte[] IMifareStandardReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        /// <summary>
        /// The key length becomes Lc through a byte cast, so keys longer than 255 bytes would
        /// corrupt the length byte.
        /// </summary>
        void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
        {
            List<byte> command = new List<byte>();
            // The key number is carried in P2.
            command.AddRange(new byte[] { 0xFF, 0x82, 0x00, keyNumber });
            command.Add((byte)key.Length);
            command.AddRange(key);

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command.ToArray());

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareLoadKeyException);
        }

        /// <summary>
        /// With Le at 0x00 the card sets the reply length, and only the two status bytes are
        /// removed.
        /// </summary>
        byte[] IMifareStandardReader.ReadBlock(ushort address)
        {
            //Construct the APDU to read the block on the Mifare card.
            byte[] command = { 0xFF, 0xB0, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            // P1 and P2 hold the block address in big-endian order.
            command[3] = (byte)(address & 0xFF);

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command);

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareReadBlockException);

            //Get the block data from the response returned from the card. Strip off the SW1
            //and SW2 bytes
            return response.Take(response.Length - 2).ToArray();
        }

        /// <summary>
        /// The header is added before the address bytes are overwritten, because indexing a List
        /// before its items exist would throw.
        /// </summary>
        void IMifareStandardReader.WriteBlock(ushort address, byte[] data)
        {
            //Construct the APDU to write data to a block on the Mifare card.
            List<byte> command = new List<byte>();
            command.AddRange(new byte[] {0xFF, 0xD6, 0x00, 0x00});

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            command[3] = (byte)(address & 0xFF);

            // Lc comes from data.Length as a byte, which wraps above 255.
            command.Add((byte)data.Length);
            command.AddRange(data);

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command.ToArray());

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareWriteBlockException);

        }
        #endregion

        #region IMifareDESFireReader Members

        /// <summary>
        /// The DESFire interface uses the same serial number command.
        /// </summary>
        byte[] IMifareDESFireReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        #endregion
    }
}
