/*
 * Builds vendor-class and ISO 7816-4 APDUs for a GSC-IS card's virtual machine objects: selecting
 * applets and objects, reading properties and access control rules, and writing, reading and using
 * card buffers. Each method fills an ApduCommand, sends it through the inherited card and logs the
 * mapped return code. Commands that expect only status words pass a 2-byte receive length to
 * card.Transmit. The rest use the inherited 258-byte TransmitDetermineBufferSize, or
 * TransmitDetermineLeSize, which resends with the card's suggested Le.
 */
using System;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// This class implements the globalPlatform commands, GST-IS commands, and
	/// generic smartcard commands for GSC-IS compliant cards.  The underlying
	/// implementation of these cards is beyond the scope of these descriptions, but
	/// the underlying smartcard is a generic smartcard that complies with ISO
	/// 7816-4 command syntax.  This particular class is used for "vendor specific"
	/// commands that are used for accessing the virtual machine (VM) objects
	/// and other stuff.  It should not normally be required to use these commands
	/// to access objects on the card and users should prefer to have the code on
	/// the client-side initialize and send the appropriate commands for accessing
	/// the card.  This class is for testing purposes only.
	/// </summary>
	public class GscisVmCardServices : GscisCoreCardServices
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(GscisVmCardServices));

		/// <summary>
		/// Each value is sent unchanged as P1 by GetACR; ONE, JUST_APPLET and JUST_OBJECT need an
		/// ID in the data field, and the others must have none.
		/// </summary>
		public enum ACRRequestTypes : uint
		{
			ALL = 0x00,
			ONE = 0x01,
			ALL_APPLET = 0x10,
			JUST_APPLET = 0x11,
			JUST_OBJECT = 0x12,
			ACCESS_METHOD_PROVIDER = 0x20,
			SERVICE_APPLET = 0x21
		} // ACRRequestTypes

		public GscisVmCardServices(ICard card) : base(card)
		{
		}


		public ApduResponse SelectApplet(byte[] aid)
		{
			if (aid.Length < 5 || aid.Length > 16)
				throw new ArgumentException("The AID must be between 5 and 16 bytes.");
			ApduCommand command = new ApduCommand();
			command.CLA = 0x00;
			command.INS = 0xA4;
			command.P1 = 0x04;
			command.P2 = 0x00;
			command.Lc = (byte) aid.Length;
			command.DataField = aid;
			// IncludeLe stays true, so the command ends in a 0x00 Le byte: 00 A4 04 00 Lc AID 00.
			command.Le = 0;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // SelectApplet


		public ApduResponse SelectObject(byte[] oid)
		{
			if (oid.Length != 2)
				throw new ArgumentException("The object ID must be 2 bytes.");
			ApduCommand command = new ApduCommand();
			command.CLA = 0x00;
			command.INS = 0xA4;
			command.P1 = 0x02;
			command.P2 = 0x00;
			command.Lc = (byte) oid.Length;
			command.DataField = oid;
			command.Le = 0;
			// No Le is sent and only SW1 SW2 are expected back, hence the 2-byte receive length;
			// for example 00 A4 02 00 02 followed by the two OID bytes.
			command.IncludeLe = false;

			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // SelectObject


		public ApduResponse GetProperties(bool allProperties)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x00;
			command.INS = 0x56;
			command.P1 = (byte) (allProperties ? 0x01 : 0x00);
			command.P2 = 0x00;
			command.Lc = 0;
			// Header plus Le only, e.g. 00 56 01 00 00 for all properties; if the card answers 6C
			// xx, TransmitDetermineLeSize resends with Le = xx and an xx + 2 byte buffer.
			command.IncludeLc = false;
			command.DataField = null;
			command.Le = 0;

			TransmitResult result = TransmitDetermineLeSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // GetProperties


		public ApduResponse GetProperties(byte[] tags)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x00;
			command.INS = 0x56;
			command.P1 = 0x02;
			command.P2 = 0x00;
			command.Lc = (byte) tags.Length;
			command.DataField = tags;
			command.Le = 0;

			TransmitResult result = TransmitDetermineLeSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // GetProperties


		public void GetACR(ACRRequestTypes type)
		{
			switch (type)
			{
				case ACRRequestTypes.ONE:
				case ACRRequestTypes.JUST_APPLET:
				case ACRRequestTypes.JUST_OBJECT:
					throw new ArgumentException("An ID must be provided for this request type.");
			}
			ApduCommand command = new ApduCommand();
			command.CLA = 0x80;
			command.INS = 0x56;
			command.P1 = (byte) type;
			command.P2 = 0x00;
			command.Lc = 0;
			command.IncludeLc = false;
			command.DataField = null;
			command.Le = 0;
			// Both Lc and Le are dropped, so only the 4-byte header 80 56 P1 00 is sent; the
			// result is logged but not returned.
			command.IncludeLe = false;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
		} // GetACR

		public void GetACR(ACRRequestTypes type, byte[] id)
		{
			switch (type)
			{
				case ACRRequestTypes.ONE:
				case ACRRequestTypes.JUST_APPLET:
				case ACRRequestTypes.JUST_OBJECT:
					break;
				default:
					// An empty ID is accepted for these types and yields 80 56 P1 00 00.
					if (id.Length > 0)
					{
						throw new ArgumentException("ID must not be provided for this request type.");
					}
					break;
			}
			ApduCommand command = new ApduCommand();
			command.CLA = 0x80;
			command.INS = 0x56;
			command.P1 = (byte) type;
			command.P2 = 0x00;
			command.Lc = (byte) id.Length;
			command.DataField = id;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
		} // GetACR

		public ApduResponse UpdateBuffer(ushort offset, bool tbuffer, byte[] data)
		{
			byte[] d1 = new byte[data.Length + 1];
			// The data is prefixed with a buffer selector, 0x01 when tbuffer is true and 0x02
			// otherwise, so Lc is data.Length + 1.
			d1[0] = (byte) (tbuffer ? 0x01 : 0x02);
			Array.Copy(data, 0, d1, 1, data.Length);

			byte[] offsetBits = BitConverter.GetBytes(offset);
			ApduCommand command = new ApduCommand();
			command.CLA = 0x80;
			command.INS = 0x58;
			// BitConverter returns host byte order; on a little-endian host an offset of 0x0123
			// gives P1 = 0x01 and P2 = 0x23.
			command.P1 = offsetBits[1];
			command.P2 = offsetBits[0];
			command.Lc = (byte) d1.Length;
			command.DataField = d1;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		}


		public TransmitResult ReadBuffer(ushort offset, bool tbuffer, byte bytesToRead)
		{
			byte[] data = new byte[2];
			// The data field is the buffer selector followed by the byte count to read.
			data[0] = (byte) (tbuffer ? 0x01 : 0x02);
			data[1] = bytesToRead;
			byte[] offsetBits = BitConverter.GetBytes(offset);
			ApduCommand command = new ApduCommand();
			command.CLA = 0x80;
			command.INS = 0x52;
			command.P1 = offsetBits[1];
			command.P2 = offsetBits[0];
			command.Lc = (byte) data.Length;
			command.DataField = data;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = TransmitDetermineBufferSize(command);
			// A 61 xx reply means xx bytes are waiting; one GET RESPONSE for xx bytes is issued
			// and its result replaces the first, e.g. 61 20 requests 0x20 bytes with a 0x22-byte
			// buffer.
			if (result.Response.ReturnCode == ApduReturnCodes.NUMBER_OF_BYTES)
			{
				result = GetResponse(result.Response.RemainingBytes);
			}
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result;
		} // ReadBuffer

		public TransmitResult PrivateSignDecrypt(byte[] data)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x80;
			command.INS = 0x42;
			command.P1 = 0x00;
			command.P2 = 0x00;
			command.Lc = (byte) data.Length;
			command.DataField = data;
			// Le 0x00 is sent; a 61 xx reply is returned to the caller without a GET RESPONSE
			// follow-up.
			command.Le = 0;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result;
		} // PrivateSignDecrypt
	} // GscisVmCardServices
} // Evsator.Commons.SmartCards
