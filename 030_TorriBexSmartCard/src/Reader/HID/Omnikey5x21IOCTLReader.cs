/*
 * Builds reader commands with class byte 0xFF and sends each through the inherited ExchangeAPDU.
 * The commands read the card serial number, load a MIFARE key, authenticate a block, and read or
 * write a block. Each method checks the second-to-last response byte, accepts 0x90 or 0x61 and
 * otherwise throws an Exception with a resource message. Methods that return data drop the last
 * two status bytes. The MIFARE members are explicit interface implementations, so callers reach
 * them only through the interface types. Both interface GetCardSerialNumber members forward to the
 * public method.
 */
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader.PCSC;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.HID
{
    public class Omnikey5x21IOCTLReader : IOCTLReader, IMifareStandardReader, IMifareDESFireReader
    {
        public Omnikey5x21IOCTLReader()
            : base()
        {
        }

        public Omnikey5x21IOCTLReader(string readerName)
            : base(readerName)
        {
        }

        public byte[] GetCardSerialNumber()
        {
            byte[] apdu = { 0xFF, 0xCA, 0x00, 0x00, 0x00 };
            byte[] result = ExchangeAPDU(apdu);

			// Only the first status byte is checked, so any second status byte is accepted after
			// 0x90 or 0x61.
			if (result[result.Length - 2] != 0x90 && result[result.Length - 2] != 0x61)
			{
				throw new Exception(Resource.GetSerialNumberException);
			}

            return result.Take(result.Length - 2).ToArray( );
        }


        void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
        {
            // The 16-bit block address is split big-endian into P1 and P2, so 0x0104 gives 0x01
            // then 0x04.
            byte[] apdu = { 0xFF, 0x88, (byte)((address >> 8) & 0xFF), (byte)(address & 0xFF), keyType, keyNumber };
            byte[] result = ExchangeAPDU(apdu);
			if (result[result.Length - 2] != 0x90 && result[result.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareAuthenticationException);
			}
        }

		byte[] IMifareStandardReader.GetCardSerialNumber()
		{
			return GetCardSerialNumber();
		}

		void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
        {
            List<byte> apdu = new List<byte>();
            apdu.AddRange(new byte[] { 0xFF, 0x82, 0x20, 0x00 });
            // Overwrites the 0x00 placeholder at index 3, so P2 carries the key slot number while
            // P1 stays 0x20.
            apdu[3] = keyNumber;
            apdu.Add((byte)key.Length);
            apdu.AddRange(key);
			byte[] result = ExchangeAPDU(apdu.ToArray());
			if (result[result.Length - 2] != 0x90 && result[result.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareLoadKeyException);
			}
        }

        byte[] IMifareStandardReader.ReadBlock(ushort address)
        {
            byte[] apdu = { 0xFF, 0xB0, (byte)((address >> 8) & 0xFF), (byte)(address & 0xFF), 0x00 };
            byte[] result = ExchangeAPDU(apdu);
			if (result[result.Length - 2] != 0x90 && result[result.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareReadBlockException);
			}
            return result.Take(result.Length - 2).ToArray( );
        }

		void IMifareStandardReader.WriteBlock(ushort address, byte[] data)
        {
            List<byte> apdu = new List<byte>();
            apdu.AddRange(new byte[] { 0xFF, 0xD6, (byte)((address >> 8) & 0xFF), (byte)(address & 0xFF) });
            // Lc is the data length cast to a byte, so only its low eight bits are sent.
            apdu.Add((byte)data.Length);
            apdu.AddRange(data);
            byte[] result = ExchangeAPDU(apdu.ToArray());
			if (result[result.Length - 2] != 0x90 && result[result.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareWriteBlockException);
			}
        }

        byte[] IMifareDESFireReader.GetCardSerialNumber()
        {
            return GetCardSerialNumber();
        }
	}
}
