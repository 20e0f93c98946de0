using System;
using System.Collections.Generic;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// This class provides the methods needed to access the underlying globalPlatform
	/// specification as well as the generic smartcard functions to access any card.
	/// </summary>
	public abstract class GscisCoreCardServices : ICardServices
	{
		#region Member variables

		protected ICard card;
		/// <summary>
		/// Used as the CLA for the core commands; it stays zero unless a subclass assigns it.
		/// </summary>
		protected byte cla;

		#endregion
		#region Properties

		public ICard Card
		{
			get { return card; }
		} // Card
		#endregion
		#region Constructor

		protected GscisCoreCardServices(ICard card)
		{
			this.card = card;
		} // Constructor

		#endregion
		#region Methods


		/// <summary>
		/// Sends the get response command to the card.  When sending a command to
		/// the card that requires more response data than the card is capable of
		/// sending at once, the card will continue sending data in order on however
		/// many cycles are required.  However, when the card has done this, the
		/// correct return code is set for each cycle except the last one.  The host
		/// should interpret the return code of the status word SW2, where the status
		/// word SW1 is 0x61.  For example, retcode 0x61AA is SW1=0x61 and SW2=0xAA.
		/// The host can tell if there are more processing requests it needs to send
		/// by this type of return code.  Each request to GetResponse makes the 
		/// remaining byte count available to the application in the 
		/// <see cref="ApduResponse.RemainingBytes"/> property of the response
		/// object.  The host software can determine if there is remaining bytes
		/// available by calling this method until this value returns a nonzero
		/// value in addition to the normal return code.  An example of how to 
		/// handle this is:
		/// <code>
		/// <br/> do {
		/// <br/> 	response = card.GetResponse(card.Le);
		/// <br/> 	.
		/// <br/> 	. // Handle the response results
		/// <br/> 	.
		/// <br/> } while (response.ReturnCode == ApduReturnCodes.NUMBER_OF_BYTES);
		/// </code>
		/// </summary>
		/// <param name="numberOfBytes">Then number of bytes requested from the card
		/// from the current command.  If there are more bytes to receive, the
		/// <see cref="ApduResponse.RemainingBytes"/> is returned as non-zero and the
		/// response return code is returned as 0x6100.</param>
		public TransmitResult GetResponse(uint numberOfBytes)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0xC0;
			command.P1 = 0;
			command.P2 = 0;
			command.Lc = 0;
			command.IncludeLc = false;
			command.DataField = null;
			// An Le of zero asks for up to 256 bytes, so the receive buffer is sized 256 plus two
			// status bytes; values above 255 are truncated by the byte cast.
			command.Le = (byte) numberOfBytes;

			TransmitResult result =
				card.Transmit(new TransmitParameters(command, (uint)(((numberOfBytes != 0) ? numberOfBytes : 256) + 2)));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result;
		} // GetResponse


		/// <summary>
		/// Sends the VERIFY_PIN command with no parameters to the card.  Details on
		/// the structure any other optional parameters that may be used when using
		/// these predefined CLA and INS bytes can be found in the globalPlatform
		/// Card Specification Version 2.2 and GSC-IS Version 4.2.1.
		/// <br/><br/>The command sent will be <br/>
		/// <code>card.Transmit(0x00, 0x20, 0x00, 0x00, null, 0)</code>
		/// </summary>
		public ApduResponse VerifyPIN()
		{
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0x20;
			command.P1 = 0;
			command.P2 = 0;
			command.Lc = 0;
			// This variant sends no data bytes, so the header's Lc of zero and the data agree.
			command.DataField = null;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		}
		// VerifyPIN

		/// <summary>
		/// This method sends the VERIFY_PIN command to the card.  Details on the 
		/// structure any other optional parameters that may be used when using 
		/// these predefined CLA and INS bytes can be found in the globalPlatform
		/// Card Specification Version 2.2 and GSC-IS Version 4.2.1.
		/// <br/><br/>The command sent will be <br/>
		/// <code>card.Transmit(0x00, 0x20, 0x00, 0x00, pin, 0)</code> where pin 
		/// must be 8 bytes or an ArgumentException is thrown.
		/// </summary>
		/// <param name="pin">CHV/PIN of the person seeking authentication.  This
		/// must be 8 bytes or an ArgumentException is thrown.</param>
		/// <returns></returns>
		public ApduResponse VerifyPIN(byte[] pin)
		{
			// A null pin throws NullReferenceException before this check.
			if (pin.Length != 8)
				throw new ArgumentException("PIN must be 8 bytes.");
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0x20;
			command.P1 = 0;
			command.P2 = 0;
			command.Lc = (byte) pin.Length;
			command.DataField = pin;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // VerifyPIN


		/// <summary>
		/// This method sends the GET_CHALLENGE command to the card.  Details on 
		/// the structure any other optional parameters that may be used when using 
		/// these predefined CLA and INS bytes can be found in the globalPlatform
		/// Card Specification Version 2.2 and GSC-IS Version 4.2.1.
		/// <br/><br/>The command sent will be <br/>
		/// <code>card.Transmit(0x00, 0x84, 0x00, 0x00, null, challengeLength)
		/// </code><br/><br/>
		/// <B>GSC-IS Version 4.2.1:</B> Commands and Data:  Get Challenge <br/>
		/// 
		/// <I>This process applies to all types of cryptographic tokens (PKI, 
		/// symmetric key) and is used to send a random number to the token to be
		/// transformed then returned to the host software.  The Host Software 
		/// challenges the user's card, either by directing the user to insert a 
		/// card valid for a local PC client or by requiring possession of a card
		/// proximate with the card activation device, or Host Application.  For 
		/// most GSC-IS applications, the proper response to a challenge shall 
		/// demonstrate the card's path validation to a root certification authority
		/// (which the Host Software may also be challenged to respond to).</I>
		/// </summary>
		/// <param name="challengeLength"></param>
		/// <returns></returns>
		public TransmitResult GetChallenge(uint challengeLength)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0x84;
			command.P1 = 0;
			command.P2 = 0;
			command.Lc = 0;
			command.IncludeLc = false;
			command.DataField = null;
			command.Le = (byte) challengeLength;

			// The buffer allows the challenge plus two status bytes; a length of zero sizes it at
			// just two.
			TransmitResult result = card.Transmit(new TransmitParameters(command, challengeLength + 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result;
		}
		// GetChallenge


		/// <summary>
		/// This method sends the EXTERNAL_AUTHENTICATE command to the card.  Details
		/// on the structure any other optional parameters that may be used when 
		/// using these predefined CLA and INS bytes can be found in the globalPlatform
		/// Card Specification Version 2.2 and GSC-IS Version 4.2.1.  
		/// <br/><br/>The command sent will be <br/>
		/// <code>card.Transmit(0x00, 0x82, (algo | protocol), key, cryptogram, 
		/// 0x00)</code><br/><br/>
		/// <B>GSC-IS Version 4.2.1:</B> Commands and Data: External Authenticate
		/// <br/>
		/// <I>This is the default means of challenging the card.  It is used to 
		/// send a random number and optionally a MAC to the token to be either 
		/// decrypted (symmetric) or encrypted with and signed and returned to the
		/// host software for verification.  The Host Software challenges the user's
		/// card, either by directing the user to insert a card valid for a local
		/// PC client or by requiring possession of a card proximate with the card 
		/// activation device, or Host Application.  For most GSC-IS applications,
		/// the proper response to a challenge shall demonstrate that the card's
		/// path validation leads to a root certification authority (which the Host
		/// Software may also be challenged to respond to).</I><br/><br/>
		/// GSC-IS challenge process should be scrutinized with respect to behavior
		/// when the CardEventListener's UpdateCardStatus method is called indicating
		/// that the card may have been removed from the reader.  The host software
		/// must be able to handle this access and either queue the request or deny
		/// access to the underlying card resource until the reader's state changes
		/// back and is able to satisfy any challenge request, especially if the 
		/// card in the reader has changed.
		/// </summary>
		/// <param name="algorithm"></param>
		/// <param name="protocol"></param>
		/// <param name="keyNum"></param>
		/// <param name="cryptogram"></param>
		/// <returns></returns>
		public ApduResponse ExternalAuthenticate(Algorithms algorithm, MessageProtocols protocol, uint keyNum, byte[] cryptogram)
		{
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0x82;
			// The algorithm sits in the high nibble and the protocol in the low nibble, e.g.
			// AESCBC128 (9) with CMAC (1) gives P1 0x91; algorithms above 15 lose their high bits
			// in the shift.
			command.P1 = (byte) algorithm;
			command.P1 <<= 4;
			command.P1 |= (byte) protocol; // Compatible algorithm functions
			command.P2 = (byte) keyNum;
			command.Lc = (byte) cryptogram.Length;
			command.DataField = cryptogram;
			command.Le = 0;
			command.IncludeLe = false;

			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // ExternalAuthenticate

		/// <summary>
		/// This method sends the INTERNAL_AUTHENTICATE command to the card.  Details
		/// on the structure any other optional parameters that may be used when 
		/// using these predefined CLA and INS bytes can be found in the globalPlatform
		/// Card Specification Version 2.2 and GSC-IS Version 4.2.1.  
		/// <br/><br/>The command sent will be <br/>
		/// <code>card.Transmit(0x00, 0x88, algo, key, data, 
		/// 0x00)</code><br/><br/>
		/// <B>GSC-IS</B> only specifies the use of the EXTERNAL_AUTHENTICATE 
		/// command.
		/// </summary>
		/// <param name="algorithm"></param>
		/// <param name="keyNum"></param>
		/// <param name="data"></param>
		/// <returns></returns>
		public TransmitResult InternalAuthenticate(Algorithms algorithm, uint keyNum, byte[] data) {
			ApduCommand command = new ApduCommand();
			command.CLA = cla;
			command.INS = 0x88;
			command.P1 = (byte) algorithm;
			command.P2 = (byte) keyNum;
			command.Lc = (byte) data.Length;
			command.DataField = data;
			command.Le = 0;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result;
		} // InternalAuthenticate


		public virtual ApduResponse GetUid()
		{
			// Reader-level command with CLA 0xFF; P1, P2 and Le stay zero and Lc is left out.
			ApduCommand command = new ApduCommand();
			command.CLA = 0xFF;
			command.INS = 0xCA;
			command.IncludeLc = false;

			TransmitResult result = TransmitDetermineBufferSize(command);
			logger.DebugFormat("Return code: {0}", result.Response.ReturnCode);
			return result.Response;
		} // GetUid
		#endregion
		#region Helper methods

		protected TransmitResult TransmitDetermineBufferSize(ApduCommand command)
		{
			// 258 bytes covers the largest short response, 256 data bytes plus two status bytes.
			return card.Transmit(new TransmitParameters(command, 258));
		} // TransmitDetermineBufferSize


		protected TransmitResult TransmitDetermineLeSize(ApduCommand command)
		{
			// The first send only takes a status; if the card answers 0x6C, SW2 gives the correct
			// Le and the command is resent with a buffer of that size plus two.
			TransmitResult result = card.Transmit(new TransmitParameters(command, 2));
			if (result.Response.ReturnCode == ApduReturnCodes.WRONG_LENGTH_LE) {
				command.Le = result.Response.SW2;
				result = card.Transmit(new TransmitParameters(command, command.Le + (uint) 2));
			}
			return result;
		} // TransmitDetermineLeSize

		/// <summary>
		/// Keeps calling GetResponse while the card reports 0x61, each time asking for the count it
		/// reported; every reply is kept in order.
		/// </summary>
		protected IList<TransmitResult> GetAllResponses(uint bytesToRead)
		{
			IList<TransmitResult> results = new List<TransmitResult>();
			TransmitResult result;
			do {
				result = GetResponse(bytesToRead);
				results.Add(result);
				bytesToRead = result.Response.RemainingBytes;
			} while (result.Response.ReturnCode == ApduReturnCodes.NUMBER_OF_BYTES);
			return results;
		} // GetAllResponses
		#endregion

		public enum Algorithms : uint
		{
			TripleDESECB = 0,
			TripleDESCBC = 1,
			DESECB = 2,
			DESCBC = 3,
			RSA512 = 4,
			RSA768 = 5,
			RSA1024 = 6,
			RSA2048 = 7,
			AESECB128 = 8,
			AESCBC128 = 9,
			AESECB192 = 10,
			AESCBC192 = 11,
			AESECB256 = 12,
			AESCBC256 = 13,
			ECC256 = 17,
			ECC384 = 20,
			CS2 = 39,
			CS7 = 46,
			ALG_RSA_1024 = RSA1024,
			ALG_RSA_2048 = RSA2048,
			ALG_ECC_256 = ECC256,
			ALG_ECC_384 = ECC384,
			P256 = CS2,
			P384 = CS7,
		} // Algorithms


		public enum MessageProtocols : uint
		{
			NONE = 0x00,
			CMAC = 0x01,
			COMMAND_ENCRYPTION_AND_CMAC = 0x03
		} // MessageProtocols
		private static readonly ILog logger = LogManager.GetLogger(typeof(GscisCoreCardServices));
	} // GscisCoreCardServices
} // Evsator.Commons.SmartCards
