using System;

using Evsator.Commons.SmartCards.Interop;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Provides access to iCLASS extensions to the Windows SmartCard API.
	/// </summary>
	internal class iCLASSCardServices : GscisCoreCardServices
	{
		[System.Runtime.InteropServices.DllImport("scardsyn", EntryPoint="SCardCLICCTransmit", CharSet=System.Runtime.InteropServices.CharSet.Auto)]
		private static extern Evsator.Commons.SmartCards.Interop.SCardReturnCodes SCardCLICCTransmit(System.IntPtr hCard, byte[] pbSendBuffer, uint cbSendLength, byte[] pbRecvBuffer, ref uint pcbRecvLength);
		private static readonly ILog log = LogManager.GetLogger(typeof(iCLASSCardServices));

		public iCLASSCardServices(ICard card) : base(card)
		{
		}

		internal ApduResponse CliccTransmit(byte[] apdu, int receiveLen)
		{
			// The buffer is trimmed to the length the reader actually returned,
			// so the status is read from the end of the actual reply.
			byte[] receiveBuffer = new byte[receiveLen];
			uint len = (uint) receiveLen;
			SCardReturnCodes retcode = SCardCLICCTransmit(card.Handle, apdu,
				(uint) apdu.Length, receiveBuffer, ref len);
			log.DebugFormat("SCardCLICCTransmit: {0}", retcode);
			// A reader-level failure throws CardException instead of returning a response.
			if (retcode != SCardReturnCodes.SCARD_S_SUCCESS)
			{
				throw new CardException(retcode);
			}
			Array.Resize(ref receiveBuffer, (int) len);
			ApduResponse response = new ApduResponse(receiveBuffer);
			log.DebugFormat("iCLASS return code: {0}", response.ReturnCode);
			return response;
		} // CliccTransmit

	} // iCLASSCardServices
} // Evsator.Commons.SmartCards
