using System;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// This class implements the DESFire commands, globalPlatform commands, 
	/// GST-IS commands, and generic smartcard commands.
	/// <br/><br/>
	/// The commands that this class is capable of sending here comply and are 
	/// used by applications designed for Mifare DESFire chips.  These products
	/// are manufactured by a number of OEM's including Infineon, Inside Contactless,
	/// ST Smartcard and NXP.  There are also other chips that claim to be
	/// "Mifare DESFire compliant" but this class will only work for chips that
	/// have their own commands implemented with the same INS bytes and the same
	/// functional usage identical to true Mifare DESFire chips.<br/><br/>
	/// DesFire cards do not have a simple APDU interface because most of the
	/// ISO 7816-3 APDU messages are not supported with the exception of the INS
	/// bytes, and to some extent the CLA byte.  Instead, response to APDU commands
	/// come back the same way they are sent to the card. So the response to the
	/// DesFire INS byte being sent will be the INS byte.  The DesFireCardServices
	/// class will fill in the correct DesFire INS byte, but if the user tries
	/// to send another INS byte such as the ISO 7816-4 "0x88 INTERNAL_AUTHENTICATE"
	/// the same value "0x88" will be returned.
	/// <br/><b>If you want to use ISO 7816-4 commands instead, you should implement
	/// the ICard and ICardServices interfaces directly rather than through this
	/// class.</b>
	/// </summary>
	public class DesFireCardServices : GscisCoreCardServices
	{
		/// <summary>
		/// Set once Authenticate1 sees an unrecognised status, after which later calls on this
		/// instance send their commands wrapped by TestCommand.
		/// </summary>
		private bool elyctisHack;
		private static readonly ILog logger = LogManager.GetLogger(typeof(DesFireCardServices));

		public DesFireCardServices(ICard card) : base(card)
		{
		}

		public DesFireSelectApplicationResponse SelectApplication(byte[] aid)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0x5A;
			command.Lc = (byte) aid.Length;
			command.DataField = aid;
			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return new DesFireSelectApplicationResponse(result.Response);
		}

		public ApduResponse Authenticate1(byte keyNum)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0x0A;
			command.Lc = 0x01;
			command.DataField = new byte[] {keyNum};
			TransmitResult result = TransmitDetermineBufferSize(command);
			// An UNKNOWN code means the reply was not in the 0x91 form, so the command is retried
			// through the wrapper, and once more if the card reports COMMAND_ABORTED.
			if (result.Response.DESFireRetcode == DesFireRetcodes.UNKNOWN)
			{
				// HACK for crappy Elyctis cards
				elyctisHack = true;
				result = TestCommand(command);
				if (result.Response.DESFireRetcode == DesFireRetcodes.COMMAND_ABORTED)
				{
					result = TestCommand(command);
				}
			}
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // Authenticate1

		public ApduResponse Authenticate2(byte[] key)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0xAF;
			command.Lc = (byte) key.Length;
			command.DataField = key;
			TransmitResult result;
			if (elyctisHack)
			{
				result = TestCommand(command);
			}
			else
			{
				result = TransmitDetermineBufferSize(command);
			}
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // Authenticate2

		public ApduResponse ReadData(byte fileNum, int offset, int length)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0xBD;
			command.Lc = 7;
			// Offset and length are each sent as three little-endian bytes, e.g. offset 0x012345
			// becomes 45 23 01; bits above 24 are dropped.
			command.DataField = new[]
				{
					fileNum, (byte) (offset & 0xFF), (byte) ((offset >> 8) & 0xFF), (byte) ((offset >> 16) & 0xFF),
					(byte) (length & 0xFF), (byte) ((length >> 8) & 0xFF), (byte) ((length >> 16) & 0xFF)
				};
			TransmitResult result;
			if (elyctisHack){
				result = TestCommand(command);
			}else{
				result = TransmitDetermineBufferSize(command);
			}
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // ReadData

		public ApduResponse GetFileSettings(byte fileNum)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0xF5;
			command.Lc = 0x01;
			command.DataField = new byte[] {fileNum};
			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // GetFileSettings

		public ApduResponse AdditionalFrame()
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0xAF;
			command.IncludeLe = false;
			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // AdditionalFrame

		public override ApduResponse GetUid()
		{
			// GetVersion can return its data over up to three frames; at most two further frames
			// are requested here.
			ApduResponse response = GetVersion();
			if (response.DESFireRetcode == DesFireRetcodes.ADDITIONAL_FRAME)
			{
				response = AdditionalFrame();
				if (response.DESFireRetcode == DesFireRetcodes.ADDITIONAL_FRAME)
				{
					response = AdditionalFrame();
				}
			}
			// With at least 21 bytes, the bytes from offset 0x0E on are kept and a 91 00 status is
			// appended, so the result parses as a DESFire success holding just that tail.
			if (response.ResponseMessage.Length >= 21)
			{
				byte[] msg = new byte[response.ResponseMessage.Length - 0x0E + 2];
				Array.Copy(response.ResponseMessage, 0x0E, msg, 0, response.ResponseMessage.Length - 0x0E);
				msg[msg.Length - 2] = 0x91;
				msg[msg.Length - 1] = 0x00;
				response = new ApduResponse(msg);
			}
			return response;
		} // GetUid


		public ApduResponse GetVersion()
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0x60;
			command.IncludeLe = false;
			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // GetVersion

		public ApduResponse GetApplicationIDs()
		{
			ApduCommand command = new ApduCommand();
			command.CLA = 0x90;
			command.INS = 0x6A;
			command.IncludeLe = false;
			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.DESFireRetcode);
			return result.Response;
		} // GetApplicationIDs

		private TransmitResult TestCommand(ApduCommand command)
		{
			// The whole DESFire command is wrapped as the data of an FF 98 03 00 reader command.
			byte[] cmdBytes = command.GetBytes();
			ApduCommand testCmd = new ApduCommand();
			testCmd.CLA = 0xFF;
			testCmd.INS = 0x98;
			testCmd.P1 = 0x03;
			testCmd.P2 = 0x00;
			testCmd.Lc = (byte) cmdBytes.Length;
			testCmd.DataField = cmdBytes;
			testCmd.Le = 0;
			testCmd.IncludeLe = true;
			TransmitResult result = TransmitDetermineBufferSize(testCmd);
			// The reader's own status is dropped and the inner reply, whose last two bytes are the
			// card's status, is parsed again as a response.
			if (result.Response.ResponseMessage.Length >= 2)
			{
				byte[] data = new byte[result.Response.ResponseMessage.Length];
				Array.Copy(result.Response.ResponseMessage, data, data.Length);
				result = new TransmitResult(new ApduResponse(data),(uint) data.Length);
			}
			return result;
		} // TestCommands
	} // DesFireCardServices
} // Evsator.Commons.SmartCards
