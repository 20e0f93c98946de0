namespace TorriBex.Biometric
{
	/// <summary>
	/// Security level for fingerprint matching
	/// </summary>
	public enum SecurityLevel
	{
		/// <summary>
		/// Convenient matching policy for fingerprint
		/// </summary>
		Convenient,

		/// <summary>
		/// Normal matching policy
		/// </summary>
		Normal,

		/// <summary>
		/// Highest matching policy
		/// </summary>
		High
	}
}
