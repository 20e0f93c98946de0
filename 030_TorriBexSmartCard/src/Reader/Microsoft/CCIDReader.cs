/*
 * Sends the FF-class reader commands for the card serial number and for Mifare key loading,
 * authentication and block read and write, but through the APDU exchange it inherits from
 * PCSCReader. Every method builds a command, calls ExchangeAPDU, checks only SW1 for 0x90 or 0x61,
 * and otherwise throws an Exception with a resource message. The class holds no state between
 * calls, so steps such as loading a key and then authenticating a block must be sequenced by the
 * caller. The three serial-number entry points, one public and two explicit, all send the same
 * command.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.Microsoft
{
    public class CCIDReader : TorriBex.SmartCard.Reader.PCSC.PCSCReader, IMifareStandardReader, IMifareDESFireReader
    {
        public CCIDReader()
            : base()
        {
        }

        public CCIDReader(string readerName) : base(readerName)
        { }

        public byte[] GetCardSerialNumber()
        {
            byte[] apdu, response;

            // Get-data command: P1 and P2 are zero and Le is 0.
            apdu = new byte[]
            {
                0xFF, 0xCA, 0x00, 0x00, 0x00
            };

            response = ExchangeAPDU(apdu);

            // SW2 is not looked at, so any response whose second-last byte is 0x90 or 0x61 counts
            // as success.
            if (
                response[response.Length - 2] != 0x90
                &&
                response[response.Length - 2] != 0x61
                )
                throw new Exception(
                    Properties.Resource.GetSerialNumberException
                   );

            // Strips SW1 and SW2; for example, 11 22 33 44 90 00 returns 11 22 33 44.
            return response.Take(response.Length - 2).ToArray();
        }



        /// <summary>
        /// The payload after the Lc byte of 5 holds version 1, the two block-number bytes, the key
        /// type and the key number.
        /// </summary>
        void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
        {
            byte[] apdu, response;

            apdu = new byte[]
            {
                0xFF, 0x86, 0x00, 0x00, 0x05,               // Standard Header
                0x01,                                       // Version of payload
                0x00, 0x00,                                 // Block Number
                0x00,                                       // Key Type
                0x00,                                       // Key Number
            };

            // The address is written high byte first; for example, address 0x0008 gives 0x00 and
            // 0x08.
            apdu[6] = (byte)((address >> 8) & 0xFF);
            apdu[7] = (byte)(address & 0xFF);
            apdu[8] = keyType;
            apdu[9] = keyNumber;

            response = ExchangeAPDU(apdu);

            if (
                response[response.Length - 2] != 0x90
                &&
                response[response.Length - 2] != 0x61
                )
                throw new Exception(
                   Properties.Resource.MifareAuthenticationException
                   );
        }

        /// <summary>
        /// Routes the interface call to the public serial-number method.
        /// </summary>
        byte[] IMifareStandardReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }

        /// <summary>
        /// P2 carries keyNumber, and keyType is not sent. Lc is key.Length cast to a byte, so
        /// lengths above 255 wrap.
        /// </summary>
        void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
        {
            var apdu = new List<byte>();
            byte[] response;

            apdu.AddRange(new byte[]
            {
                0xFF, 0x82, 0x00,                   // Standard Header
                keyNumber                           // key number
            });

            apdu.Add((byte)(key.Length));
            apdu.AddRange(key);

            response = ExchangeAPDU(apdu.ToArray());

            if (
                response[response.Length - 2] != 0x90
                &&
                response[response.Length - 2] != 0x61
                )
                throw new Exception(
                   Properties.Resource.MifareLoadKeyException
                   );
        }

        /// <summary>
        /// P1 and P2 take the high and low bytes of the address, and Le is 0.
        /// </summary>
        byte[] IMifareStandardReader.ReadBlock(ushort address)
        {
            byte[] apdu, response;

            apdu = new byte[]
            {
                0xFF, 0xB0, 0x00, 0x00,                     // Standard Header
                0x00                                        // Le
            };

            apdu[2] = (byte)((address >> 8) & 0xFF);
            apdu[3] = (byte)(address & 0xFF);

            response = ExchangeAPDU(apdu);

            if (
                response[response.Length - 2] != 0x90
                &&
                response[response.Length - 2] != 0x61
                )
                throw new Exception(
                   Properties.Resource.MifareReadBlockException
                   );

            // The status bytes are removed before the block data is returned.
            return response.Take(response.Length - 2).ToArray();
        }

        /// <summary>
        /// The command is assembled in a list as header, then Lc, then data.
        /// </summary>
        void IMifareStandardReader.WriteBlock(ushort address, byte[] data)
        {
            var apdu = new List<byte>();
            byte[] response;

            apdu.AddRange(new byte[]
            {
                0xFF, 0xD6, 0x00, 0x00                    // Standard Header
            });

            // These indexer writes replace bytes 2 and 3 of the header already added, so they have
            // to run before Lc and the data are appended.
            apdu[2] = (byte)((address >> 8) & 0xFF);
            apdu[3] = (byte)(address & 0xFF);

            // Lc is data.Length cast to a byte; a 16-byte block gives 0x10, and lengths above 255
            // wrap.
            apdu.Add((byte)(data.Length));
            apdu.AddRange(data);

            response = ExchangeAPDU(apdu.ToArray());

            if (
                response[response.Length - 2] != 0x90
                &&
                response[response.Length - 2] != 0x61
                )
                throw new Exception(
                   Properties.Resource.MifareWriteBlockException
                   );
        }

        /// <summary>
        /// The DESFire interface gets the serial number with the same get-data command.
        /// </summary>
        byte[] IMifareDESFireReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }
    }
}
