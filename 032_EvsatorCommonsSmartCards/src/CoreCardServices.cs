namespace Evsator.Commons.SmartCards.CoreCardServices
{
	/// <summary>
	/// Names for the status words that the card services test, pointed at the codes that
	/// <see cref="ApduResponse.ReturnCode"/> reports.
	/// </summary>
	public static class ReturnCode
	{
		/// <summary>SW1 0x61: the command worked and SW2 bytes wait for GET RESPONSE.</summary>
		public const ApduReturnCodes BytesRemaining = ApduReturnCodes.NUMBER_OF_BYTES;
	}
}
