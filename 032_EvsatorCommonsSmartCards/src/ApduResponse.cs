using System;
using System.Reflection;
using Evsator.Commons;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Represents the response of an ISO 7816 reader and smartcard to a 
	/// transaction.  The response can then be interpreted by the calling 
	/// program to determine the outcome of the transaction.
	/// </summary>
	public class ApduResponse
	{
		#region Member variables

		private readonly byte _SW1;
		private readonly byte _SW2;
		private readonly byte[] _Response;

		private readonly ApduReturnCodes _returnCode;

		#endregion
		#region Properties

		/// <summary>
		/// Returns the first status byte from the reader and/or smartcard.
		/// </summary>
		public byte SW1
		{
			get { return _SW1; }
		} // SW1


		/// <summary>
		/// Returns the second status byte from the reader and/or smartcard.
		/// </summary>
		public byte SW2
		{
			get { return _SW2; }
		} // SW2


		/// <summary>
		/// Returns the message (if any) sent from the smartcard.  The status
		/// words SW1 and SW2 are ommitted from this message.
		/// </summary>
		public byte[] ResponseMessage
		{
			get { return _Response; }
		} // ResponseMessage


		/// <summary>
		/// When a GET_RESPONSE command is issued and there are remaining bytes
		/// that may be retrieved, the number of remaining bytes is returned 
		/// here.<br/>
		/// <br/>
		/// <b>NOTE: </b>If the return code from GetResponse is defined but it
		/// is not because there are remaining bytes, this value will return
		/// <code>0</code>.
		/// </summary>
		public uint RemainingBytes
		{
			// SW2 counts remaining bytes only under SW1 0x61; any other status reports zero.
			get { return _returnCode != ApduReturnCodes.NUMBER_OF_BYTES ? 0u : _SW2; }
		} // RemainingBytes


		/// <summary>
		/// When a VERIFY_PIN command is issued and authentication failed but 
		/// there are remaining tries, the number of remaining tries is returned
		/// here.<br/>
		/// <br/>
		/// <b>NOTE: </b>If the return code from VerifyPIN is defined but it is 
		/// not because there are remaining tries, this value will return <code>
		/// 0</code>.
		/// </summary>
		public uint RemainingTries
		{
			get {
				if (_returnCode != ApduReturnCodes.AUTHENTICATION_FAILED)
					return 0;
				// When the top two bits of SW2 are set, the low six bits hold the count, so 0x63C3
				// gives 3 tries; otherwise SW2 is returned whole.
				return (_SW2 & 0xC0) != 0xC0 ? _SW2 : (_SW2 - (uint) 0xC0);
			}
		} // RemainingTries


		/// <summary>
		/// When a SELECT command is issued with an incorrect length value in
		/// the Le field, the correct length is returned here.<br/>
		/// <br/>
		/// <b>NOTE: </b>If the return code from SELECT is defined but it is not
		/// because of an incorrect Le, this value will return <code>0</code>.
		/// </summary>
		public uint Le
		{
			get { return _returnCode != ApduReturnCodes.WRONG_LENGTH_LE ? 0u : _SW2; }
		} // Le

		/// <summary>
		/// Returns the smartcard-defined return code from the command.
		/// </summary>
		public ApduReturnCodes ReturnCode
		{
			get { return _returnCode; }
		} // ReturnCode


		/// <summary>
		/// Return code for DesFire cards only.
		/// </summary>
		public DesFireRetcodes DESFireRetcode
		{
			get
			{
				// DESFire status arrives with SW1 0x91 and the card code in SW2; any other SW1
				// maps to UNKNOWN.
				if (_SW1 != 0x91) {
					return DesFireRetcodes.UNKNOWN;
				}
				// Every public static field of the enum is compared with SW2 by reflection; the
				// unboxing cast to byte requires the enum's underlying type to be byte.
				FieldInfo[] fields =
					typeof (DesFireRetcodes).GetFields(BindingFlags.Public | BindingFlags.Static);
				foreach (FieldInfo field in fields) {
					byte fieldData = (byte) field.GetValue(null);
					if (fieldData == _SW2) {
						return (DesFireRetcodes) fieldData;
					}
				}
				return DesFireRetcodes.UNKNOWN;
			}
		} // DESFireRetcode


		public bool IsSuccess
		{
			get {
				// A 0x61 status also counts as success, since the command worked and more data is
				// waiting.
				return (_returnCode == ApduReturnCodes.NORMAL_ENDING || _returnCode == ApduReturnCodes.NUMBER_OF_BYTES);
			}
		}

		#endregion
		#region Constructor

		/// <summary>
		/// This constructs a new APDU response object from the data from the 
		/// smartcard.
		/// </summary>
		/// <param name="data">The APDU response data received from the card.</param>
		public ApduResponse(byte[] data)
		{
			// Input shorter than two bytes gives SW1 and SW2 of zero with an empty message, which
			// maps to UNKNOWN below; a null array throws.
			if (data.Length < 2) {
				_SW1 = 0;
				_SW2 = 0;
				_Response = new byte[0];
			}
			else {
				// The status words are the last two bytes and everything before them is the
				// message, e.g. 01 02 90 00 gives message 01 02 with NORMAL_ENDING.
				_SW1 = data[data.Length - 2];
				_SW2 = data[data.Length - 1];
				_Response = new byte[data.Length - 2];
				Array.Copy(data, 0, _Response, 0, data.Length - 2);
			}
			switch (_SW1) {
				case 0x61:
					_returnCode = ApduReturnCodes.NUMBER_OF_BYTES;
					break;
				case 0x90:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.NORMAL_ENDING : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x62:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.WARNING_1 : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x63:
					// Any SW2 under 0x63 counts as a failed authentication; RemainingTries reads
					// the count from SW2.
					_returnCode = ApduReturnCodes.AUTHENTICATION_FAILED;
					break;
				case 0x65:
					_returnCode = _SW2 == 0x81 ? ApduReturnCodes.MEMORY_ERROR : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x67:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.WRONG_LENGTH : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x6C:
					_returnCode = ApduReturnCodes.WRONG_LENGTH_LE;
					break;
				case 0x69:
					switch (_SW2) {
						case 0x82:
							_returnCode = ApduReturnCodes.SECURITY_STATUS_NOT_SATISFIED;
							break;
						case 0x83:
							_returnCode = ApduReturnCodes.AUTHENTICATION_METHOD_BLOCKED;
							break;
						case 0x85:
							_returnCode = ApduReturnCodes.CONDITIONS_NOT_SATISFIED;
							break;
						case 0x99:
							_returnCode = ApduReturnCodes.APPLET_SELECT_FAILED;
							break;
						default:
							_returnCode = ApduReturnCodes.UNKNOWN;
							break;
					}
					break;
				case 0x6A:
					switch (_SW2) {
						case 0x80:
							_returnCode = ApduReturnCodes.INVALID_PARAMETERS_IN_DATA_FIELD;
							break;
						case 0x81:
							_returnCode = ApduReturnCodes.FUNCTION_NOT_SUPPORTED;
							break;
						case 0x82:
							_returnCode = ApduReturnCodes.APPLET_NOT_FOUND;
							break;
						case 0x84:
							_returnCode = ApduReturnCodes.INSUFFICIENT_MEMORY;
							break;
						case 0x86:
							_returnCode = ApduReturnCodes.INCORRECT_P1_OR_P2;
							break;
						case 0x88:
							_returnCode = ApduReturnCodes.REFERENCED_DATA_NOT_FOUND;
							break;
						default:
							_returnCode = ApduReturnCodes.UNKNOWN;
							break;
					}
					break;
				case 0x6D:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.INSTRUCTION_CODE_NOT_SUPPORTED : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x6E:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.CLA_VALUE_NOT_SUPPORTED : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				case 0x6F:
					_returnCode = _SW2 == 0x00 ? ApduReturnCodes.NO_DIAGNOSTIC_INFORMATION : ApduReturnCodes.OTHER_RETURN_CODES;
					break;
				default:
					_returnCode = ApduReturnCodes.UNKNOWN;
					break;
			}
		} // Constructor

		#endregion

	} // ApduResponse


} // Evsator.Commons.SmartCards
