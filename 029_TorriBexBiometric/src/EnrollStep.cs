namespace TorriBex.Biometric
{
	/// <summary>
	/// Enrollment phases for fingerprint enrollment
	/// </summary>
	public enum EnrollStep
	{
		/// <summary>
		/// Status confirming capture phase is active
		/// </summary>
		Capturing,

		/// <summary>
		/// Status confirming enroll phase is active
		/// </summary>
		Enrolling
	}
}
