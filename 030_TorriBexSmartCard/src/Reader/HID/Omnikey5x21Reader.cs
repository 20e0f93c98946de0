/*
 * Gives a contactless reader card serial number, MIFARE Standard block access and iCLASS access by
 * building APDUs byte by byte; the DESFire interface gets only the serial number. The serial
 * number and the MIFARE operations go through the base ExchangeAPDU. The iCLASS operations go
 * through ExchangeAPDUiClass, which calls the vendor SCardCLICCTransmit entry point from either a
 * Windows CE or a desktop DLL. Each operation treats SW1 0x90 or 0x61 as success, otherwise throws
 * with a resource message, and strips the two status bytes from any data it returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Reader.HID
{
	/// <summary>
	/// OMNIKEY 5x21 SmartCard Reader
	/// </summary>
	public class Omnikey5x21Reader : PCSC.PCSCReader, IMifareDESFireReader, IMifareStandardReader, IIClassReader
	{
		[DllImport("scardsyn.dll")]
		private static extern int SCardCLICCTransmit(IntPtr handle, byte[] command, uint commandLength, byte[] response, ref uint responseLength);

		/// <summary>
		/// The same native entry point from the Windows CE library; ExchangeAPDUiClass chooses
		/// between the two at run time.
		/// </summary>
		[DllImport("scsyce.dll", EntryPoint = "SCardCLICCTransmit")]
		private static extern int SCardCLICCTransmitCE(IntPtr handle, byte[] command, uint commandLength, byte[] response, ref uint responseLength);

		/// <summary>
		/// OMNIKEY 5x21 SmartCard Reader constructor
		/// </summary>
		public Omnikey5x21Reader()
		{
		}

		/// <summary>
		/// OMNIKEY 5x21 SmartCard Reader constructor
		/// </summary>
		public Omnikey5x21Reader(string readerName)
			: base(readerName)
		{
		}

		/// <summary>
		/// Gets the serial number of refered smart card
		/// </summary>
		/// <returns></returns>
		public byte[] GetCardSerialNumber()
		{
			// PC/SC GET DATA with P1 00 asks for the card UID, and Le 00 requests all available
			// bytes.
			byte[] command =
			{
				0xFF, 0xCA, 0x00, 0x00, 0x00
			},
				   response = ExchangeAPDU(command);

			if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
			{
				throw new Exception(Resource.GetSerialNumberException);
			}

			var serialNumber = response.Take(response.Length - 2).ToArray();

			return serialNumber;
		}

		void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, ushort address)
		{
			// The 16-bit block address goes big-endian into P1 and P2, e.g. 0x0104 gives P1 0x01
			// and P2 0x04.
			byte[] command =
			{
				0xFF, 0x88, (byte)((address >> 8)  & 0xFF), (byte)(address & 0xFF), /* Address of the block to authenticate. */
						keyType,                                               /* KeyType */
						keyNumber                                              /* KeyNumber */
			},
				   response = ExchangeAPDU(command);

			if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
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
			List<byte> command = new List<byte>();

			command.AddRange(new byte[] { 0xFF, 0x82, 0x20, keyNumber });/* keytype 0x20 is supported only on MI FeliCa drive equipped with a bigger memory for keys on SAM. */
			// Lc is the key length cast to byte, so it wraps for keys longer than 255 bytes.
			command.Add((byte)key.Length);                                        /* key length */
			command.AddRange(key);                                                /* key bytes */

			byte[] response = ExchangeAPDU(command.ToArray());

			if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareLoadKeyException);
			}
		}

		byte[] IMifareStandardReader.ReadBlock(ushort address)
		{
			// READ BINARY with Le 00, which leaves the block length to the reader.
			byte[] command =
			{
				0xFF, 0xB0, (byte)((address >> 8)  & 0xFF), (byte)(address & 0xFF), /* Address of the absolute block on the card. */
				0x00
			},
				   response = ExchangeAPDU(command);

			if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareReadBlockException);
			}

			var readData = response.Take(response.Length - 2).ToArray();

			return readData;
		}

		void IMifareStandardReader.WriteBlock(ushort address, byte[] data)
		{
			List<byte> command = new List<byte>();

			command.AddRange(new byte[] { 0xFF, 0xD6, (byte)((address >> 8)  & 0xFF), (byte)(address & 0xFF) }); /* Address of the absolute block on the card. */
			// Lc is the data length cast to byte, followed by the data itself.
			command.Add((byte)data.Length);                             /* data length */
			command.AddRange(data);                                     /* data bytes */

			byte[] response = ExchangeAPDU(command.ToArray());

			if (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61)
			{
				throw new Exception(Resource.MifareWriteBlockException);
			}
		}

		byte[] IMifareDESFireReader.GetCardSerialNumber()
		{
			return GetCardSerialNumber();
		}

		byte[] IIClassReader.GetCardSerialNumber()
		{
			return GetCardSerialNumber();
		}

		void IIClassReader.Select(byte bookNumber, byte pageNumber)
		{
			// The book number fills the high nibble and the page number the low nibble, e.g. book
			// 1 page 2 gives 0x12.
			byte[] command = { 0x80, 0xA6, 0x01, 0x00, 0x01, (byte)((bookNumber << 4) | pageNumber) },
				   response = ExchangeAPDUiClass(command);

			if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61))
			{
				throw new Exception(Resource.CardApplicationSelectingUnknownException);
			}
		}

		byte[] IIClassReader.ReadBlock(byte blockNumber)
		{
			// Le is fixed at 8, so each iCLASS block read requests 8 data bytes ahead of the
			// status word.
			byte[] command = { 0x80, 0xB0, 0x00, blockNumber, 0x08 },
				   response = ExchangeAPDUiClass(command);

			if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61))
			{
				throw new Exception(Resource.CardReadingException);
			}

			var readData = response.Take(response.Length - 2).ToArray();

			return readData;
		}

		void IIClassReader.Authenticate(byte keyType, byte keyNumber)
		{
			byte[] command = { 0x80, 0x88, keyType, keyNumber },
				   response = ExchangeAPDUiClass(command);

			if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61))
			{
				throw new Exception(Resource.CardAuthenticationException);
			}
		}

		void IIClassReader.WriteBlock(byte blockNumber, byte[] data)
		{
			// Lc is fixed at 8 whatever the length of data, so a caller must pass exactly one
			// 8-byte block.
			List<byte> command = new List<byte> { 0x80, 0xD6, 0x00, blockNumber, 0x08 };

			command.AddRange(data);

			byte[] response = ExchangeAPDUiClass(command.ToArray());

			if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x61))
			{
				throw new Exception(Resource.CardWritingDataException);
			}
		}

		public byte[] ExchangeAPDUiClass(byte[] command)
		{
			// responseLength goes in as the 4096-byte capacity and comes back as the number of
			// bytes received. The resize below then trims the buffer to that count.
			byte[] response = new byte[4096];

			uint responseLength = (uint)(response.Length);
			var returnCode = 0;

			if (Environment.OSVersion.Platform == PlatformID.WinCE)
			{
				returnCode = SCardCLICCTransmitCE(CardHandle, command, (uint)command.Length, response, ref responseLength);
			}
			else
			{
				returnCode = SCardCLICCTransmit(CardHandle, command, (uint)command.Length, response, ref responseLength);
			}

			// Any nonzero native status throws, and the status code is not carried in the
			// exception.
			if (returnCode != 0)
			{
				throw new Exception(Resource.CardMessageExchangeException);
			}

			Array.Resize(ref response, (int)responseLength);

			return response;
		}
	}
}
