namespace TorriBex.Biometric
{
	/// <summary>
	/// Provides manual calibration of the fingerprint sensor
	/// </summary>
	public interface IBiometricCalibrate
	{
		/// <summary>
		/// Manually calibrates the fingerprint sensor
		/// </summary>
		void CalibrateSensor();
	}
}
