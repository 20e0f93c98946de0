using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.SCM
{
    /// <summary>
    /// Reader for contactless cards that talks through PC/SC; every command checks only SW1,
    /// treating 0x90 and 0x61 as success and anything else as a failure.
    /// </summary>
    public class SCL010Reader : PCSCReader, IMifareStandardReader, IMifareDESFireReader
    {
        #region Constructor methods

        public SCL010Reader()
            : base()
        { }

        public SCL010Reader(String readerName)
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
        /// The address is placed big-endian at bytes 6 and 7; address 0x0104 becomes 0x01, 0x04.
        /// </summary>
        void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
        {
            //Construct the APDU to authentication operation.
            byte[] command = { 0xFF, 0x86, 0x00, 0x00, 0x05, 0x01, 0x00, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB - Key block 0
            command[6] = (byte)((address >> 8) & 0xFF);
            // Only the low 16 bits exist in a ushort, so the mask never drops data.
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
        /// Lc is taken from the key length cast to byte, so a key longer than 255 bytes would wrap
        /// the length and no longer match the bytes sent.
        /// </summary>
        void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
        {
            List<byte> command = new List<byte>();
            // The key number goes into P2, and P1 stays 0x00.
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
        /// Le is 0x00, so the card decides how many bytes to return; the caller gets whatever
        /// arrives, minus the two status bytes.
        /// </summary>
        byte[] IMifareStandardReader.ReadBlock(ushort address)
        {
            //Construct the APDU to read the block on the Mifare card.
            byte[] command = { 0xFF, 0xB0, 0x00, 0x00, 0x00 };

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            // P1 and P2 hold the high and low bytes of the block address.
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
        /// The four-byte header is added first so that P1 and P2 exist before the address is
        /// written into them.
        /// </summary>
        void IMifareStandardReader.WriteBlock(ushort address, byte[] data)
        {
            //Construct the APDU to write data to a block on the Mifare card.
            List<byte> command = new List<byte>();
            command.AddRange(new byte[] {0xFF, 0xD6, 0x00, 0x00});

            //Write the address MSB and LSB
            command[2] = (byte)((address >> 8) & 0xFF);
            command[3] = (byte)(address & 0xFF);

            // Lc is data.Length cast to byte, so more than 255 bytes of data would wrap and fail
            // to match the body.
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
        /// Shares the same serial number command with the other interfaces.
        /// </summary>
        byte[] IMifareDESFireReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        #endregion
    }
}
