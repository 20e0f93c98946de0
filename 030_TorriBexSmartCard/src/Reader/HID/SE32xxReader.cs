/*
 * Drives a smart-card reader over a serial port and exposes it through the IReader, IIClassReader,
 * IMifareStandardReader and IMifareDESFireReader interfaces. Each request is built as nested
 * tag-length-value blocks by the AddTag helpers and wrapped by samCommand, coreCommand or
 * hfCommand. ExchangeMessageWithReader then frames it with a length, a fixed header and a CRC, and
 * the reply is unwrapped the same way. Open must succeed before any other call, and it suspends
 * the reader's autonomous mode. CardPresent scans the field and caches the card description in
 * cardInfo, which PowerOnCard, GetCardSerialNumber and the authentication calls depend on.
 */
using System;
using System.IO.Ports;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.SmartCard.Reader.HID
{
	public class SE32xxReader : IReader, IDisposable, IIClassReader, IMifareStandardReader, IMifareDESFireReader
	{
		/// <summary>
		/// Set by PowerOnCard and by each ExchangeAPDU attempt, and cleared when an exchange fails
		/// or PowerOffCard runs; while it is true and cardInfo is set, CardPresent answers true
		/// without asking the reader.
		/// </summary>
		private bool cardOk;
		/// <summary>
		/// Raw TLV card description returned by the field scan; null means no card is known, and
		/// ParseCardData splits it into protocol, CSN, ATS, SAK, CID and FWI.
		/// </summary>
		private byte[] cardInfo;

		public SE32xxReader()
			: this("HID SE35xx")
		{
		}

		/// <summary>
		/// Port name and speed are fixed here; Open may lower the baud rate to 9600 if the first
		/// handshake times out.
		/// </summary>
		private SerialPort port = new SerialPort("COM8", 576000, Parity.None, 8, StopBits.One);
		private string readerName = string.Empty;
		/// <summary>
		/// Chooses between the plain and the encrypted random request in the IMifareStandardReader
		/// Authenticate call; only the PowerOnCard branch for protocol 02 02 resets it to false.
		/// </summary>
		private bool getEncryptedRandom;
		/// <summary>
		/// Serialises ExchangeMessageWithReader so the request and reply of two threads cannot
		/// interleave on the port.
		/// </summary>
		private object commLock = new object();

		public SE32xxReader(string readerName)
		{
			this.readerName = readerName;
		}

		public bool IsOpen
		{
			get { return port.IsOpen; }
		}

		public string Name
		{
			get { return readerName; }
			set { readerName = value; }
		}

		/// <summary>
		/// The key is sent with the persistent flag false, so the load request carries 0x00 for
		/// that field, and no SAR or key role is supplied.
		/// </summary>
		public void LoadKey(byte[] keyOID, byte[] key)
		{
			samCommandCardApiLoadKey(false, keyOID, key, null, null);
		}

		/// <summary>
		/// Reopens from scratch; the autonomous-mode suspend doubles as a handshake, because with
		/// no reply the wait loop in ExchangeMessageWithReader throws TimeoutException. That
		/// exception triggers one retry at 9600 baud. Any other failure, or a failed retry, closes
		/// the port and rethrows.
		/// </summary>
		public void Open()
		{
			Close();
			try
			{
				port.ReadTimeout = 1000;
				port.Open();
				samCommandSuspendAutonomousMode();
			}
			catch (TimeoutException)
			{
				try
				{
					Close();
					port.BaudRate = 9600;
					port.Open();
					samCommandSuspendAutonomousMode();
				}
				catch (Exception)
				{
					Close();
					throw;
				}
			}
			catch
			{
				Close();
				throw;
			}
		}

		public void Close()
		{
			if (port.IsOpen)
			{
				port.Close();
			}
		}

		/// <summary>
		/// Has three states. With a card known and cardOk set, it returns true at once. With a card
		/// known but cardOk cleared, it asks the reader to track that card. With no card known, it
		/// scans for card types 02 to 05 and registers the result before tracking. Tracking counts
		/// only a status byte of 0x02 as present.
		/// </summary>
		public bool CardPresent()
		{
			bool result = false;
			try
			{
				if (cardOk && cardInfo != null)
				{
					result = true;
				}
				else if (cardInfo != null)
				{
					result = samCommandTrackCard() == 0x02;
				}
				else
				{
					this.cardInfo = samCommandScanFieldForCard(new byte[] { 0x02, 0x03, 0x04, 0x05 });
					if (this.cardInfo != null)
					{
						samCommandSetDetectedCardInfo(cardInfo);
						result = samCommandTrackCard() == 0x02;
					}
				}
			}
			catch
			{
			}
			// Dropping the cached description forces a fresh field scan on the next call.
			if (!result && cardInfo!= null)
			{
				cardInfo = null;
			}
			return result;
		}

		/// <summary>
		/// Routes by the first byte. For 0x90 the instruction byte and the Lc data are sent as a
		/// raw frame. For 0xFF the bytes are sent as a PC/SC contactless command. Anything else is
		/// passed through as a raw frame unchanged. The checks before the try block throw to the
		/// caller, while failures inside it are absorbed into the return value.
		/// </summary>
		public byte[] ExchangeAPDU(byte[] command)
		{
			byte[] response = null;
			
			if (command.Length < 4)
			{
				throw new ArgumentException("Invalid Command", "command");
			}
			if (!port.IsOpen)
			{
				throw new ArgumentException("The port is not open");
			}
			try
			{
				this.cardOk = true;
				// The card's reply is reordered so its first byte becomes the last status byte
				// after 0x91; for example a reply {0x00, 0xAB, 0xCD} becomes {0xAB, 0xCD, 0x91,
				// 0x00}. Byte 4 is used as the data length, so a command of exactly four bytes
				// throws here and ends up returning null.
				if (command[0] == 0x90)
				{
					var apdu = new List<byte>();
					apdu.Add(command[1]);
					if (command[4] > 0)
					{
						var l = new byte[command[4]];
						Array.Copy(command, 5, l, 0, l.Length);
						apdu.AddRange(l);
					}
					byte[] result1;
					byte? sw2;
					samCommandCardApiTransmitTcl(apdu.ToArray(), null, out result1, out sw2);
					var fullResult  = new byte[result1.Length + 1];
					Array.Copy(result1, 1, fullResult, 0, result1.Length -1);
					fullResult[fullResult.Length - 2] = 0x91;
					fullResult[fullResult.Length - 1] = result1[0];
					return fullResult;
				}
				if (command[0] == 0xFF)
				{
					var result = samCommandCardApiPcscContactless(command);
					// On a 69 82 status the call blocks, for up to 300 seconds, rescanning type 02
					// until the same card is found and tracking returns 0x02. Scan errors are
					// swallowed and retried with no pause between attempts.
					if (result[result.Length - 2] == 0x69 && result[result.Length -1] == 0x82)
					{

						var removed = false;
						byte[] lastCheckCardInfo = null;
						var start = DateTime.Now;
						while (!removed && (DateTime.Now - start).TotalSeconds < 300)
						{
							try
							{
								lastCheckCardInfo = samCommandScanFieldForCard(new byte[] { 0x02 });
								if (cardInfo.SequenceEqual(lastCheckCardInfo))
								{
									this.samCommandSetDetectedCardInfo(cardInfo);
									removed = this.samCommandTrackCard() == 0x02;
								}
							}
							catch
							{

							}
						}
					}
					return result;
				}
				byte[] r2;
				byte? s2;
				this.samCommandCardApiTransmitTcl(command, null, out r2, out s2);
				return r2;
			}
			catch (SE32xxReaderException)
			{
				response = new byte[] { 0x69, 0x82 };
				this.cardOk = false;
			}
			catch
			{
				this.cardOk = false;
			}
			return response;
		}

		/// <summary>
		/// Returns an ATR-style byte array that depends on the cached card's protocol. The initial
		/// array is returned whenever no branch below replaces it, including unknown protocols and
		/// unmatched block values.
		/// </summary>
		public byte[] PowerOnCard()
		{
			var response = new byte[]
				               {
					               0x3B, 0x07, 0x55, 0x4E, 0x4B, 0x4E, 0x4F, 0x57, 0x4E
				               };
			if (this.cardInfo == null)
			{
				throw new ArgumentException("The card is not present");
			}
			cardOk = true;
			byte[] protocol;
			byte[] csn;
			byte[] ats;
			byte? sak;
			byte? cid;
			byte? fwi;
			ParseCardData(this.cardInfo, out protocol, out csn, out ats, out sak, out cid, out fwi);
			// For protocol 02 02 the card is registered with the reader again and the random-mode
			// flag is reset, so the next MIFARE authentication starts with a plain random.
			if (protocol.SequenceEqual(new byte[] { 0x02, 0x02 }))
			{
				getEncryptedRandom = false;
				this.samCommandSetDetectedCardInfo(this.cardInfo);
				if (ats.SequenceEqual(new byte[] { 0x75, 0x77, 0x81, 0x02, 0x80 }))
				{
					response = new byte[] { 0x3b, 0x81, 0x80, 0x01, 0x80, 0x80 };
					return response;
				}
				if (sak != null && (sak == 0x08 || sak == 0x88))
				{
					response = new byte[]
						           {
							           0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x03, 0x00, 0x01, 0x00, 0x00, 0x00, 0x00, 0x6A
						           };
					return response;
				}
				if (sak != null && (sak == 0x18 || sak == 0x38))
				{
					response = new byte[]
						           {
							           0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x03, 0x00, 0x02, 0x00, 0x00, 0x00, 0x00, 0x69
						           };
					return response;
				}
				// Despite its name, this counts the leading ATS bytes that come before the
				// historical bytes: the format byte plus one for each set bit among bits 4 to 7 of
				// ats[0]. An empty ATS gives 0.
				var numOfHistChars = ats.Length == 0 ? 0 : 1 +
				                     ((ats[0] >> 4) & 1) +
				                     ((ats[0] >> 5) & 1) +
				                     ((ats[0] >> 6) & 1) +
				                     ((ats[0] >> 7) & 1);
				// The result is four header bytes, the historical bytes and a check byte that XORs
				// bytes 1 to n-2. For example, ats {0x78, 0x80, 0x70, 0x02, 0xAA, 0xBB} gives a
				// count of 4 and two historical bytes. That yields 3B 82 80 01 AA BB, with check
				// byte 0x82^0x80^0x01^0xAA^0xBB = 0x12.
				response = new byte[5 + (ats.Length - numOfHistChars)];
				response[0] = 0x3B;
				response[1] = (byte)(0x80 + (byte)(ats.Length - numOfHistChars));
				response[2] = 0x80;
				response[3] = 0x01;
				Array.Copy(ats, numOfHistChars, response, 4, ats.Length - numOfHistChars);
				byte lrc = 0;
				for (int i = 1; i < response.Length - 1; i++)
				{
					lrc ^= response[i];
				}
				response[response.Length - 1] = lrc;
			}
			else if (protocol.SequenceEqual(new byte[] { 0x01, 0x04 }) || protocol.SequenceEqual(new byte[] { 0x01, 0x05 }))
			{
				// For protocol 01 04 or 01 05, anticollision is run for the second protocol byte.
				// Block 1 is read, and when it returns 8 bytes, bytes 4 and 5 taken as a
				// big-endian value select the response.
				samCommandPerformAnticollision(new byte[] { protocol[1] });
				var res = samCommandCardApiPicopassReadBlock(0x01);
				if (res.Length == 8)
				{
					switch ((res[4] << 8) + res[5])
					{
						case 0x7F1F:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x18, 0x00, 0x00, 0x00, 0x00, 0x7A
								};
							break;
						case 0xF91F:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x18, 0x00, 0x00, 0x00, 0x00, 0x7A
								};
							break;
						case 0xF99F:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x1A, 0x00, 0x00, 0x00, 0x00, 0x78
								};
							break;
						case 0xE91F:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x1C, 0x00, 0x00, 0x00, 0x00, 0x7E
								};
							break;
						case 0xF9BF:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x1D, 0x00, 0x00, 0x00, 0x00, 0x7F
								};
							break;
						case 0xF9FF:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x1D, 0x00, 0x00, 0x00, 0x00, 0x7F
								};
							break;
						case 0xE97F:
							response = new byte[]{
									0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x0A, 0x00, 0x1F, 0x00, 0x00, 0x00, 0x00, 0x7D
								};
							break;
					}
				}
			}
			return response;
		}

		/// <summary>
		/// Only clears cardOk; cardInfo is kept, so the next CardPresent tracks the same card
		/// instead of rescanning.
		/// </summary>
		public void PowerOffCard()
		{
			this.cardOk = false;
		}

		public void Dispose()
		{
			if (port.IsOpen)
			{
				port.Close();
			}
			port.Dispose();
		}

		byte[] IIClassReader.GetCardSerialNumber()
		{
			return GetCardSerialNumber();
		}

		void IIClassReader.Select(byte bookNumber, byte pageNumber)
		{
			samCommandCardApiPicopassSelect(bookNumber, pageNumber);
		}

		byte[] IIClassReader.ReadBlock(byte blockNumber)
		{
			return samCommandCardApiPicopassReadBlock(blockNumber);
		}

		/// <summary>
		/// Key type 0 maps to 0x01 and every other value maps to 0x00; the key is named by the
		/// three-byte OID 03 00 keyNumber, and no previous OID is sent.
		/// </summary>
		void IIClassReader.Authenticate(byte keyType, byte keyNumber)
		{
			var kt = keyType == 0 ? (byte)0x01 : (byte)0x00;
			samCommandCardApiPicopassMutualAuth(kt, new byte[] { 0x03, 0x00, keyNumber }, null);
		}

		void IIClassReader.WriteBlock(byte blockNumber, byte[] data)
		{
			samCommandCardApiPicopassWriteBlock(blockNumber, data);
		}

		#region IMifareReader Members
		/// <summary>
		/// The first authentication after a PowerOnCard reset requests a plain random, and every
		/// later one requests an encrypted random. The address is cut to its low byte, so 0x0104
		/// authenticates block 0x04.
		/// </summary>
		void IMifareStandardReader.Authenticate(byte keyNumber, byte keyType, UInt16 address)
		{
			var blockRandom = getEncryptedRandom ? samCommandCardApiMifareGetEncryptedRandom((byte)address, keyType) : samCommandCardApiMifareGetRandom((byte)address, keyType);
			getEncryptedRandom = true;
			samCommandCardApiMifareMutualAuth(new byte[] { 0x03, 0x01, keyNumber }, blockRandom, (byte)address, keyType);
		}

		byte[] IMifareStandardReader.GetCardSerialNumber()
		{
			return this.GetCardSerialNumber();
		}

		/// <summary>
		/// keyType is not sent; the key goes to OID 03 01 keyNumber, the same OID Authenticate
		/// uses, with the persistent flag sent as 0x00.
		/// </summary>
		void IMifareStandardReader.LoadKey(byte keyNumber, byte keyType, byte[] key)
		{
			var volatileKey = false;
			this.samCommandCardApiLoadKey(volatileKey, new byte[] { 0x03, 0x01, keyNumber }, key, null, null);
		}

		byte[] IMifareStandardReader.ReadBlock(UInt16 address)
		{
			return samCommandCardApiMifareReadBlock((byte)address, null, null, null);
		}

		void IMifareStandardReader.WriteBlock(UInt16 address, byte[] data)
		{
			samCommandCardApiMifareWriteBlock((byte)address, data, null, null);
		}
		#endregion

		#region IMifareDESFireReader Members
		byte[] IMifareDESFireReader.GetCardSerialNumber()
		{
			return this.GetCardSerialNumber();
		}

		/// <summary>
		/// Returns the CSN from the cached card description with 90 00 appended, for example CSN 01
		/// 02 03 04 gives 01 02 03 04 90 00; it throws if no card has been detected.
		/// </summary>
		public byte[] GetCardSerialNumber()
		{
			if (this.cardInfo == null)
			{
				throw new Exception("The card is not present");
			}
			byte[] protocol;
			byte[] csn;
			byte[] ats;
			byte? sak;
			byte? cid;
			byte? fwi;
			ParseCardData(cardInfo, out protocol, out csn, out ats, out sak, out cid, out fwi);
			var retVal = new byte[csn.Length + 2];
			Array.Copy(csn, retVal, csn.Length);
			retVal[csn.Length] = 0x90;
			retVal[csn.Length + 1] = 0x00;
			return retVal;
		}

		#endregion

		#region Private Methods
		/// <summary>
		/// Encodes a TLV length: below 0x80 as one byte, below 0x100 as 0x81 plus one byte, and
		/// otherwise as 0x82 plus two big-endian bytes, so 300 becomes 82 01 2C.
		/// </summary>
		private IEnumerable<byte> SetLengthBytes(int length)
		{
			var retVal = new List<byte>();
			if (length < 0x80)
			{
				retVal.Add((byte)length);
			}
			else if (length < 0x100)
			{
				retVal.Add(0x81);
				retVal.Add((byte)length);
			}
			else
			{
				retVal.Add(0x82);
				retVal.Add((byte)(length / 0x100));
				retVal.Add((byte)(length % 0x100));
			}
			return retVal;            
		}

		/// <summary>
		/// Reverses SetLengthBytes and advances offset past the length field; a first byte of 0x81
		/// or 0x82 selects the long form, and any other byte is the length itself.
		/// </summary>
		private int GetLength(byte[] data, ref int offset)
		{
			int retVal = data[offset++];
			if (retVal == 0x81)
			{
				retVal = data[offset++];
			}
			else if (retVal == 0x82)
			{
				retVal = data[offset++] * 0x100 + data[offset++];
			}
			return retVal;
		}

		/// <summary>
		/// A null or empty value is written as a zero length with no value bytes, so AddTag(0x83)
		/// yields 83 00.
		/// </summary>
		private byte[] AddTag(byte[] tag, byte[] data)
		{
			var retVal = new List<byte>();
			retVal.AddRange(tag);
			if (data == null || data.Length == 0)
			{
				retVal.Add(0x00);
			}
			else
			{
				retVal.AddRange(this.SetLengthBytes(data.Length));
				retVal.AddRange(data);
			}
			return retVal.ToArray();
		}

		private byte[] AddTag(byte tag, byte[] data)
		{
			return this.AddTag(new[]{tag}, data);
		}

		private byte[] AddTag(byte tag)
		{
			return this.AddTag(new[] {tag});
		}

		private byte[] AddTag(byte[] tag)
		{
			return this.AddTag(tag, null);
		}

		/// <summary>
		/// Reads one TLV entry at offset and leaves offset on the next entry. Tags are always taken
		/// as one byte. A length that runs past the end of data makes Array.Copy throw.
		/// </summary>
		private void GetNextTag(byte[] data, ref int offset, out byte[] tag, out byte[] value)
		{
			byte tByte = 0;
			tByte = data[offset++];
			if ((tByte & 0x1f) == 0x1f) // => multi-byte tag
			{
				tag = new byte[1];
				tag[0] = tByte;
			}
			else
			{
				tag = new byte[1];
				tag[0] = tByte;
			}
			int len = this.GetLength(data, ref offset);
			value = new byte[len];
			Array.Copy(data, offset, value, 0, len);
			offset += len;
		}

		/// <summary>
		/// Fields missing from the data stay empty or null. Unknown tags are skipped, and a
		/// repeated tag keeps its last value.
		/// </summary>
		private void ParseCardData(byte[] data, out byte[] protocol, out byte[] csn, out byte[] ats, out byte? sak, out byte? cid, out byte? fwi)
		{
			protocol = new byte[0];
			csn = new byte[0];
			ats = new byte[0];
			sak = null;
			cid = null;
			fwi = null;
			var offset = 0;
			while (offset < data.Length)
			{
				byte[] tag;
				byte[] value;
				this.GetNextTag(data, ref offset, out tag, out value);
				if (tag.SequenceEqual(new byte[] { 0x80 }))
				{
					protocol = value;
				}
				else if (tag.SequenceEqual(new byte[] { 0x81 }))
				{
					csn = value;
				}
				else if (tag.SequenceEqual(new byte[] { 0x82 }))
				{
					ats = value;
				}
				else if (tag.SequenceEqual(new byte[] { 0x83 }))
				{
					sak = value[0];
				}
				else if (tag.SequenceEqual(new byte[] { 0x84 }))
				{
					cid = value[0];
				}
				else if (tag.SequenceEqual(new byte[] { 0x85 }))
				{
					fwi = value[0];
				}
			}

		}

		private void samCommandGetVersionInfo(out int majorVersion, out int minorVersion, out byte[] id, out byte? cpuType)
		{
			majorVersion = 0;
			minorVersion = 0;
			id = new byte[0];
			cpuType = null;
			var result = this.samCommand(this.AddTag(0x82));
			var offset = 0;
			while (offset < result.Length)
			{
				byte[] tag;
				byte[] value;
				this.GetNextTag(result, ref offset, out tag, out value);
				if (tag.SequenceEqual(new byte[] { 0x80 }))
				{
					majorVersion = value[0];
					minorVersion = value[1];
				}
				if (tag.SequenceEqual(new byte[] { 0x81 }))
				{
					id = value;
				}
				if (tag.SequenceEqual(new byte[] { 0x82 }))
				{
					cpuType = value[0];
				}
			}
		}

		/// <summary>
		/// Wraps the command in tag 0xA0 and returns only the value of the first TLV in the reply,
		/// which must carry tag 0x8A. coreCommand and hfCommand follow the same pattern with their
		/// own request and reply tags.
		/// </summary>
		private byte[] samCommand(byte[] command)
		{
			var inputData = new List<byte>();
			inputData.AddRange(this.AddTag(0xa0, command));
			var result = this.ExchangeMessageWithReader(inputData.ToArray());
			var offset = 0;
			byte[] retValTag;
			byte[] retVal;
			this.GetNextTag(result, ref offset, out retValTag, out retVal);
			if (!retValTag.SequenceEqual(new byte[] { 0x8a }))
			{
				throw new Exception("Invalid response");
			}
			return retVal;
		}

		private byte[] coreCommand(byte[] command)
		{
			var inputData = new List<byte>();
			inputData.AddRange(this.AddTag(0xa5, command));
			var result = this.ExchangeMessageWithReader(inputData.ToArray());
			var offset = 0;
			byte[] retValTag;
			byte[] retVal;
			this.GetNextTag(result, ref offset, out retValTag, out retVal);
			if (!retValTag.SequenceEqual(new byte[] { 0x82 }))
			{
				throw new Exception("Invalid response");
			}
			return retVal;
		}

		private byte[] hfCommand(byte[] command)
		{
			var inputData = new List<byte>();
			inputData.AddRange(this.AddTag(0xa1, command));
			var result = this.ExchangeMessageWithReader(inputData.ToArray());
			var offset = 0;
			byte[] retValTag;
			byte[] retVal;
			this.GetNextTag(result, ref offset, out retValTag, out retVal);
			if (!retValTag.SequenceEqual(new byte[] { 0xa0 }))
			{
				throw new Exception("Invalid response");
			}
			return retVal;
		}

		private void samCommandSuspendAutonomousMode()
		{
			this.samCommand(this.AddTag(0x83));
		}

		private void samCommandResumeAutonomousMode()
		{
			this.samCommand(this.AddTag(0x84));
		}

		/// <summary>
		/// Returns the first status byte of the track reply; callers treat 0x02 as the card still
		/// being in the field.
		/// </summary>
		private byte samCommandTrackCard()
		{
			var result = this.samCommand(this.AddTag(0x92));
			return result[0];
		}

		private byte[] samCommandGetSerialNumber()
		{
			return this.samCommand(this.AddTag(0x96));
		}

		private byte[] samCommandGetLastReportedCardInfo()
		{
			return this.samCommand(this.AddTag(new byte[] { 0x9f, 0x20 }));
		}

		/// <summary>
		/// The byte count is sent big-endian in two bytes, so 300 becomes 01 2C.
		/// </summary>
		private byte[] samCommandGetRandomNumber(Int16 numberOfBytes)
		{
			byte[] data = new byte[2];
			data[0] = (byte)(numberOfBytes / 256);
			data[1] = (byte)(numberOfBytes % 256);
			return this.samCommand(this.AddTag(0x9c, data));
		}

		/// <summary>
		/// Card types go under tag 0x80 inside tag 0xA6. A reply starting with 0xBE is an error:
		/// error class 1 means nothing was found and returns null. Other classes throw with the
		/// code from bytes 9 and 10. Otherwise the whole reply becomes the cached card description.
		/// </summary>
		private byte[] samCommandScanFieldForCard(byte[] cardTypes)
		{
			
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0x80, cardTypes));
			var dict1 = new List<byte>();
			dict1.AddRange(this.AddTag(0xa6, dict.ToArray()));
			var vres = this.samCommand(dict1.ToArray());
			if (vres[0] == 0xbe)
			{
				var errorClass = vres[4];
				if (errorClass == 1)
				{
					return null;
				}
				var errorCode = (UInt16)(vres[9]*256 + vres[10]);
				throw new SE32xxReaderException(errorClass, errorCode);
			}
			return vres;
		}

		/// <summary>
		/// The reader must be told which card to use before tracking or card commands; this sends
		/// the cached description back under 0xA0 inside 0xAD.
		/// </summary>
		private void samCommandSetDetectedCardInfo(byte[] cardInfo)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0xa0, cardInfo));
			var dict1 = new List<byte>();
			dict1.AddRange(this.AddTag(0xad, dict.ToArray()));
			this.samCommand(dict1.ToArray());
		}

		private byte[] samCommandPerformAnticollision(byte[] protocols)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0x80, protocols));
			var dict1 = new List<byte>();
			dict1.AddRange(this.AddTag(0xb7, dict.ToArray()));
			var result = this.samCommand(dict1.ToArray());
			return result;
		}

		private byte[] samCommandCardApiMifareGetRandom(byte blockNumber, byte keyType)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { blockNumber }));
			data.AddRange(this.AddTag(0x81, new[] { keyType }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa0, data.ToArray()));
			return this.samCommandCardApiMifare(data1.ToArray());
		}

		private byte[] samCommandCardApiMifareGetEncryptedRandom(byte blockNumber, byte keyType)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { blockNumber }));
			data.AddRange(this.AddTag(0x81, new[] { keyType }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa1, data.ToArray()));
			return this.samCommandCardApiMifare(data1.ToArray());
		}

		/// <summary>
		/// Each layer nests the previous one. ReadBlock(4) builds 80 01 04, then A2 03 80 01 04,
		/// then A1 05 A2 03 80 01 04 in samCommandCardApiMifare, then A5 07 … in
		/// samCommandProcessCardApi, and finally A0 09 A5 07 A1 05 A2 03 80 01 04 in samCommand.
		/// </summary>
		private byte[] samCommandCardApiMifareReadBlock(byte blockNumber, byte? numberOfBlocks, byte? responseMAC, byte? plainData)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { blockNumber }));
			if (numberOfBlocks != null)
			{
				data.AddRange(this.AddTag(0x81, new[] { (byte)numberOfBlocks }));
			}
			if (responseMAC != null)
			{
				data.AddRange(this.AddTag(0x82, new[] { (byte)responseMAC }));
			}
			if (plainData != null)
			{
				data.AddRange(this.AddTag(0x83, new[] { (byte)plainData }));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa2, data.ToArray()));
			return this.samCommandCardApiMifare(data1.ToArray());
		}

		private void samCommandCardApiMifareMutualAuth(byte[] oid, byte[] randomNumber, byte? block, byte? keyType)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, oid));
			// An empty random is left out, but a null one would throw here.
			if (randomNumber.Length > 0)
			{
				data.AddRange(this.AddTag(0x81, randomNumber));
			}
			if (block != null)
			{
				data.AddRange(this.AddTag(0x82, new[] { (byte)block }));
			}
			if (keyType != null)
			{
				data.AddRange(this.AddTag(0x83, new[] { (byte)keyType }));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa3, data.ToArray()));
			this.samCommandCardApiMifare(data1.ToArray());
		}

		private void samCommandCardApiMifareHalt()
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0xa4));
			this.samCommandCardApiMifare(data.ToArray());
		}

		private void samCommandCardApiMifareWriteBlock(byte blockNumber, byte[] data, byte? responseMAC, byte? plainData)
		{
			var apiData = new List<byte>();
			apiData.AddRange(this.AddTag(0x80, new[] { blockNumber }));
			apiData.AddRange(this.AddTag(0x81, data));
			if (responseMAC != null)
			{
				apiData.AddRange(this.AddTag(0x82, new[] { (byte)responseMAC }));
			}
			if (plainData != null)
			{
				apiData.AddRange(this.AddTag(0x83, new[] { (byte)plainData }));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa5, apiData.ToArray()));
			this.samCommandCardApiMifare(data1.ToArray());
		}

		private byte[] samCommandCardApiMifare(byte[] command)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0xa1, command));
			return this.samCommandProcessCardApi(dict.ToArray());
		}

		private void samCommandCardApiLoadKey(bool persistent, byte[] oid, byte[] keyValue, byte? sar, byte? keyRole)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { persistent ? (byte)0x01 : (byte)0x00 }));
			data.AddRange(this.AddTag(0x81, oid));
			if (keyValue.Length > 0)
			{
				data.AddRange(this.AddTag(0x82, keyValue));
			}
			if (sar != null)
			{
				data.AddRange(this.AddTag(0x83, new[] { (byte)sar }));
			}
			if (keyRole != null)
			{
				data.AddRange(this.AddTag(0x84, new[] { (byte)keyRole }));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa5, data.ToArray()));
			this.samCommandProcessCardApi(data1.ToArray());
		}

		/// <summary>
		/// A reply tagged 0xA0 holds the card's data under 0x80 and an optional chaining flag under
		/// 0x81. Tag 0xA1 throws IOException. Tag 0x82 returns with both outputs null, and any
		/// other tag throws.
		/// </summary>
		private void samCommandCardApiTransmitTcl(byte[] command, bool? commandChainingFlag, out byte[] responseData, out byte? responseChainingFlag)
		{
			responseChainingFlag = null;
			responseData = null;
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, command));
			if (commandChainingFlag != null)
			{
				data.AddRange(this.AddTag(0x81, new[] { (bool)commandChainingFlag ? (byte)0x01 : (byte)0x00 }));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa4, data.ToArray()));
			var result = this.samCommandProcessCardApi(data1.ToArray());
			var offset = 0;
			byte[] retValTag;
			byte[] retVal;
			this.GetNextTag(result, ref offset, out retValTag, out retVal);
			if (retValTag.SequenceEqual(new byte[] { 0xa0 }))
			{
				offset = 0;
				result = retVal;
				while (offset < result.Length)
				{
					this.GetNextTag(result, ref offset, out retValTag, out retVal);
					if (retValTag.SequenceEqual(new byte[] { 0x80 }))
					{
						responseData = retVal;
					}
					else if (retValTag.SequenceEqual(new byte[] { 0x81 }))
					{
						responseChainingFlag = retVal[0];
					}
				}
				return;
			}
			else if (retValTag.SequenceEqual(new byte[] { 0xa1 }))
			{
				throw new System.IO.IOException("Invalid response");
			}
			else if (retValTag.SequenceEqual(new byte[] { 0x82 }))
			{
				return;
			}
			throw new Exception();
		}

		private byte[] samCommandCardApiPcscContactless(byte[] command)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0x83, command));
			return this.samCommandProcessCardApi(dict.ToArray());
		}

		private byte[] samCommandCardApiPicopassSelect(int bookNumber, int pageNumber)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { (byte)bookNumber }));
			data.AddRange(this.AddTag(0x81, new[] { (byte)pageNumber }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa0, data.ToArray()));
			return this.samCommandCardApiPicopass(data1.ToArray());
		}

		/// <summary>
		/// The block number goes out as two bytes, a zero high byte and the low byte, so block 1 is
		/// sent as 00 01.
		/// </summary>
		private byte[] samCommandCardApiPicopassReadBlock(int blockNumber)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new byte[] { 0x00, (byte)blockNumber }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa1, data.ToArray()));
			return this.samCommandCardApiPicopass(data1.ToArray());
		}

		private byte[] samCommandCardApiPicopassRead4Block(int blockNumber)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new byte[] { 0x00, (byte)blockNumber }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa1, data.ToArray()));
			return this.samCommandCardApiPicopass(data1.ToArray());
		}

		private void samCommandCardApiPicopassWriteBlock(int blockNumber, byte[] data)
		{
			var apiData = new List<byte>();
			apiData.AddRange(this.AddTag(0x80, new byte[] { 0x00, (byte)blockNumber }));
			apiData.AddRange(this.AddTag(0x81, data));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa5, apiData.ToArray()));
			this.samCommandCardApiPicopass(data1.ToArray());
		}

		private byte[] samCommandCardApiPicopassMutualAuth(byte keyType, byte[] keyOID, byte[] previousOID)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80, new[] { keyType }));
			data.AddRange(this.AddTag(0x81, keyOID));
			// A previous OID is added only when it is exactly three bytes long; anything else is
			// silently left out.
			if (previousOID != null && previousOID.Length == 3)
			{
				data.AddRange(this.AddTag(0x82, previousOID));
			}
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa4, data.ToArray()));
			return this.samCommandCardApiPicopass(data1.ToArray());
		}

		private byte[] samCommandCardApiPicopass(byte[] command)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0xa0, command));
			return this.samCommandProcessCardApi(dict.ToArray());
		}

		private byte[] samCommandProcessCardApi(byte[] command)
		{
			var dict1 = new List<byte>();
			dict1.AddRange(this.AddTag(0xa5, command));
			return this.samCommand(dict1.ToArray());
		}

		private byte[] samCommandProcessSNMPMessage(byte[] command)
		{
			var dict = new List<byte>();
			dict.AddRange(this.AddTag(0x94, command));
			return this.samCommand(dict.ToArray());
		}

		private void coreCommandReset()
		{
			this.coreCommand(new byte[] { 0x82 });
		}

		private void coreCommandResetSAM()
		{
			this.coreCommand(new byte[] { 0x85 });
		}

		/// <summary>
		/// The rate is sent as three big-endian bytes, so 115200 (0x01C200) becomes 01 C2 00; rates
		/// above 0xFFFFFF lose their top bits.
		/// </summary>
		private void coreCommandSetBaudrate(int baudrate)
		{
			var data = new List<byte>();
			data.AddRange(this.AddTag(0x80,
									  new[]
										  {
											  (byte)((baudrate >> 16) & 0xff), (byte)((baudrate >> 8) & 0xff),
											  (byte)(baudrate & 0xff)
										  }));
			var data1 = new List<byte>();
			data1.AddRange(this.AddTag(0xa4, data.ToArray()));
			this.coreCommand(data1.ToArray());
		}
		#endregion


		/// <summary>
		/// The outgoing frame is a two-byte big-endian length covering the six header bytes plus
		/// the message, then the header, the message, and a CRC over all of those. A 4-byte message
		/// gets length 00 0A. The reply is read as length, body and CRC, and the CRC is checked
		/// over the length and body.
		/// </summary>
		private byte[] ExchangeMessageWithReader(byte[] message)
		{
			lock (commLock)
			{
				var retVal = new List<byte>();
				int offset = 0;
				// Stale bytes left over from an earlier exchange would otherwise be read as this
				// reply's length.
				port.DiscardInBuffer();
				port.DiscardOutBuffer();
				retVal.Add((byte)((message.Count() + 6) / 256));
				retVal.Add((byte)((message.Count() + 6) % 256));
				retVal.AddRange(new byte[] { 0x44, 0x0A, 0x44, 0x00, 0x00, 0x00 });
				retVal.AddRange(message);
				retVal.AddRange(Crc16KermitCcitt.ComputeChecksum(retVal));
				this.port.Write(retVal.ToArray(), 0, retVal.Count);
				// Waits about 3 seconds in 10 ms steps for the two length bytes. Each Read below
				// can still throw TimeoutException after the port's ReadTimeout, which Open sets
				// to 1000 ms.
				var readTimeoutMsDelayCounter = 300;
				while (port.BytesToRead < sizeof(UInt16) && readTimeoutMsDelayCounter > 0)
				{
					readTimeoutMsDelayCounter--;
					if (readTimeoutMsDelayCounter == 0)
					{
						throw new TimeoutException();
					}
					System.Threading.Thread.Sleep(10);
				}
				offset = 0;
				var byteLength = new byte[sizeof(UInt16)];
				while (offset < byteLength.Length)
				{
					offset += port.Read(byteLength, offset, byteLength.Length - offset);
				}
				offset = 0;
				var length = (UInt16)(byteLength[0] * 256 + byteLength[1]);
				var data = new byte[length];
				while (offset < data.Length)
				{
					offset += port.Read(data, offset, data.Length - offset);
				}
				offset = 0;
				var checksum = new byte[sizeof(UInt16)];
				while (offset < checksum.Length)
				{
					offset += port.Read(checksum, offset, checksum.Length - offset);
				}
				var transChecksum = new Crc16KermitCcitt();
				transChecksum.PutBytes(byteLength);
				transChecksum.PutBytes(data);
				var computedChecksum = transChecksum.FinalizeBytes();
				if (!computedChecksum.SequenceEqual(checksum))
				{
					throw new ApplicationException("CRC Error");
				}
				// The second body byte must be 0x44, matching the second header byte sent.
				if (data[1] != 0x44)
				{
					throw new ApplicationException("Message destination error");
				}
				byte ec;
				UInt16 status;
				offset = 6;
				// Payload tag 0xBE signals a reader error: the error class comes from body byte 10
				// and the status from bytes 13 and 14. Any other tag is not checked, and its value
				// is returned as the content.
				if (data[offset++] == 0xbe)
				{
					ec = data[10];
					status = (UInt16)(data[13] * 256 + data[14]);
					throw new SE32xxReaderException(ec, status);
				}
				var contentLength = this.GetLength(data, ref offset);
				var content = new byte[contentLength];
				Array.Copy(data, offset, content, 0, contentLength);
				return content;
			}
		}

	}
}
