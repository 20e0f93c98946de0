namespace Evsator.Application.Framework.Source
{
	/// <summary>
	/// Specifies the formats that are allowed to be set in the ChuidCredentialSource.PINFormat property.
	/// </summary>
	public enum WiegandPINFormat
	{
		/// <summary>
		/// The FASC-N PIV Wiegand 67-bit format.
		/// </summary>
		Standard = 2,

		/// <summary>
		/// The Dorado PIV and PIV-I Wiegand 75-bit format.
		/// </summary>
		Dorado = 4,

		/// <summary>
		/// The PIN digits as binary-coded decimal.
		/// </summary>
		BCD = 0,

		// The names the panel settings give the formats above.
		TornerioStandard = Standard,
		DoradoFormat = Dorado,
	}
}
