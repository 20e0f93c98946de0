namespace TorriBex.Biometric
{
	/// <summary>
	/// Kind of fingerprint matching
	/// </summary>
	public enum MatchingType
	{
		/// <summary>
		/// 1:1 verification against a known template
		/// </summary>
		OneToOne = 0,

		/// <summary>
		/// 1:N identification against many templates
		/// </summary>
		OneToN = 1
	}
}
