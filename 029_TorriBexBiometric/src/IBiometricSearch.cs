namespace TorriBex.Biometric
{
	/// <summary>
	/// Exposes member methods for a biometric identification task. This
	/// interface is implemented by a TorriBex.Biometric.FingerprintScanner provider
	/// to perform 1:N verification.
	/// </summary>
	public interface IBiometricSearch
	{
		/// <summary>
		/// Runs a 1:N match algorithm using the enrolled data within the local database. 
		/// </summary>
		/// <param name="statusCallback">status callback during capture</param>
		void Search(CaptureStatusCallback statusCallback);

		/// <summary>
		/// Cancels the identification process
		/// </summary>
		void CancelSearch();
	}
}
