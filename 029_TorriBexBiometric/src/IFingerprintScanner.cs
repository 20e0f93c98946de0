using System;

namespace TorriBex.Biometric
{
	/// <summary>
	/// Provides members for controlling the physical fingerprint scanner
	/// </summary>
	public interface IFingerprintScanner : IDisposable
	{
		#region Interface Implementation

		/// <summary>
		/// Gets the information about scanner model and information
		/// </summary>
		FingerprintScannerInfo ScannerInfo { get; }

		/// <summary>
		/// Indicates whether the scanner is currently running or has
		/// been stopped
		/// </summary>
		ScannerStateEnum ScannerState { get; }

		/// <summary>
		/// Gets whether the scanner has been opened successfuly by a previous Open()
		/// method. The default value is false.
		/// </summary>
		bool IsOpen { get; }

		/// <summary>
		/// Maximal capture timeout in miliseconds
		/// </summary>
		int CaptureTimeout { get; set; }

		/// <summary>
		/// Opens and initializes the fingerprint scanner.
		/// </summary>
		void Open();

		/// <summary>
		/// Closes the fingerprint scanner if required
		/// </summary>
		void Close();

		/// <summary>
		/// Captures a single fingerprint using the fingerprint scanner.
		/// </summary>
		/// <param name="rawImage">at the end of the action, the image is returned to this parameter (always same size)</param>
		/// <param name="captureInfo">specifies the reconstruction configuration for the capture</param>
		/// <param name="statusCallback">status callback during capture</param>
		void Capture(out byte[] rawImage, FingerCaptureInfo captureInfo, CaptureStatusCallback statusCallback);

		/// <summary>
		/// Cancels capture procedure.
		/// </summary>
		void CancelCapture();

		/// <summary>
		/// Detects whether a finger is present on the fingerprint scanner's scan area
		/// </summary>
		/// <returns>true, if a finger is detected, false is no finger is detected</returns>
		bool IsFingerPresent();


		/// <summary>
		/// Calibrates the fingerprint scanner.
		/// </summary>
		void Calibrate();

		/// <summary>
		/// Checks whether the device is still connected.
		/// </summary>
		bool IsConnected();

		#endregion
	}
}
