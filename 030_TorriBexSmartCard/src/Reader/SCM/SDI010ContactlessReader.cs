using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.SCM
{
    /// <summary>
    /// Contactless PC/SC reader; when there is no card, its serial number method returns an empty
    /// array instead of throwing.
    /// </summary>
    public class SDI010ContactlessReader : PCSCReader, IMifareDESFireReader, IMifareStandardReader
    {
        #region Constructor methods
        public SDI010ContactlessReader() : base() { }

        public SDI010ContactlessReader(String readerName) : base(readerName) { }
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

        /// <summary>
        /// Returns an empty array rather than throwing when no card is present.
        /// </summary>
        byte[] IMifareStandardReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        /// <summary>
        /// Le is 0x00, so the reply length comes from the card.
        /// </summary>
        byte[] IMifareStandardReader.ReadBlock(UInt16 address)
        {
            //Construct the APDU to read the block on the Mifare card.
            byte[] command = { 0xFF, 0xB0, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            // The block address goes into P1 and P2 with the high byte first.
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
        /// The four header bytes are added before P1 and P2 are overwritten by index.
        /// </summary>
        void IMifareStandardReader.WriteBlock(UInt16 address, byte[] data)
        {
            //Construct the APDU to write data to a block on the Mifare card.
            List<byte> command = new List<byte>();
            command.AddRange(new byte[] {0xFF, 0xD6, 0x00, 0x00});

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            command[3] = (byte)(address & 0xFF);

            // data.Length is cast to byte for Lc, which wraps above 255.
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
            // Lc is a byte cast of the key length.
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
            // The address is big-endian in bytes 6 and 7; 0x0104 gives 0x01, 0x04.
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
