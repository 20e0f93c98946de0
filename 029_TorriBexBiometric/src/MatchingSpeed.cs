namespace TorriBex.Biometric
{
	/// <summary>
	/// Matching speed levels. Lower speeds required better fingerprint quality.
	/// </summary>
	public enum MatchingSpeed
	{
		/// <summary>
		/// Low matching speed.
		/// </summary>
		Low = 1,

		/// <summary>
		/// Medium matching speed.
		/// </summary>
		Medium = 3,

		/// <summary>
		/// High matching speed.
		/// </summary>
		High = 5
	}
}
