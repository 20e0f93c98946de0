namespace TorriBex.Biometric
{
	/// <summary>
	/// Exposes member methods for a biometric fingerprint match task. This
	/// interface is implemented by a TorriBex.Biometric.FingerprintScanner provider
	/// to perform match between two fingerprint (or one fingerprint and iris) templates.
	/// </summary>
	public interface IBiometricMatcher
	{
		/// <summary>
		/// Compares a single object from the local database to a probe template obtained from an object of interest.
		/// </summary>
		/// <param name="template">a template from the subject you want to match to the local store</param>
		void Match(byte[] template);
	}
}
