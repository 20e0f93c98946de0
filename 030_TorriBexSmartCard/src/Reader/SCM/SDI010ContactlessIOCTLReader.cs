using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.SCM
{
    /// <summary>
    /// Contactless reader that uses IOCTLReader; it matches SDI010ContactlessReader command for
    /// command.
    /// </summary>
    public class SDI010ContactlessIOCTLReader : IOCTLReader, IMifareDESFireReader, IMifareStandardReader
    {
        #region Constructor methods
        public SDI010ContactlessIOCTLReader() : base() { }

        public SDI010ContactlessIOCTLReader(String readerName) : base(readerName) { }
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

            //If no card in contactless field return a 0-length byte array
            if (response[response.Length - 2] == 0x6D)
                return new byte[0];

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.GetSerialNumberException);

            //Get the serial number from the response returned from the card. Strip off the SW1 and SW2 bytes
            return response.Take(response.Length-2).ToArray();
        }
        #endregion
        #region IMifareStandardReader Members

        byte[] IMifareStandardReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        /// <summary>
        /// Le is 0x00, so the card sets the length, and the two status bytes are stripped.
        /// </summary>
        byte[] IMifareStandardReader.ReadBlock(UInt16 address)
        {
            //Construct the APDU to read the block on the Mifare card.
            byte[] command = { 0xFF, 0xB0, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            // The address goes big-endian into P1 and P2.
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

        void IMifareStandardReader.WriteBlock(UInt16 address, byte[] data)
        {
            //Construct the APDU to write data to a block on the Mifare card.
            List<byte> command = new List<byte>();
            // The header must exist before the address bytes are set by index.
            command.AddRange(new byte[] {0xFF, 0xD6, 0x00, 0x00});

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            command[3] = (byte)(address & 0xFF);

            // Lc is a byte cast of data.Length, so data over 255 bytes wraps it.
            command.Add((byte)data.Length);
            command.AddRange(data);

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command.ToArray());

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareWriteBlockException);

        }

        void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
        {
            //Construct the APDU to load key operation.
            List<byte> command = new List<byte>();
            command.AddRange(new byte[] { 0xFF, 0x82, 0x00, keyNumber });
            // A key longer than 255 bytes would wrap the byte length.
            command.Add((byte)key.Length);
            command.AddRange(key);

            //Transmit the query and obtain the response.
            byte[] response = ExchangeAPDU(command.ToArray());

            //An APDU response must always contain the SW1 and SW2 bytes
            if ((response[response.Length - 2] != 0x90) && (response[response.Length - 2] != 0x61))
                throw new Exception(Resource.MifareLoadKeyException);
        }

        void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
        {
            //Construct the APDU to authentication operation.
            byte[] command = { 0xFF, 0x86, 0x00, 0x00, 0x05, 0x01, 0x00, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB - Key block 0
            command[6] = (byte)((address >> 8) & 0xFF);
            // The address is big-endian in bytes 6 and 7, so 0x0104 gives 0x01, 0x04.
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

        #endregion

        #region IMifareDESFireReader Members

        byte[] IMifareDESFireReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        #endregion
    }
}
