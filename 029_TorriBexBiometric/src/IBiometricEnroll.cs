using System.Collections.Generic;

namespace TorriBex.Biometric
{
	/// <summary>
	/// Exposes member methods for a biometric fingerprint enrollment task. This
	/// interface is implemented by a TorriBex.Biometric.FingerprintScanner provider
	/// to provide enrollment capability.
	/// </summary>
	public interface IBiometricEnroll
	{
		/// <summary>
		/// Enrolls a subject by capturing a number of finger print scans defined by
		/// TorriBex.Biometric.FingerprintScanner.CaptureNumber and returns a single
		/// biometric template for use with TorriBex.Biometric.IBiometricVerify.Verify()
		/// and TorriBex.Biometric.IBiometricMatch.Verify()
		/// </summary>
		/// <param name="template">a homogenous template for 1:1 and 1:N verification
		/// purposes capable to be match with IBiometricVerify.Verify().</param>
		/// <param name="enrollInfo">specifies hand and fingers to be enrolled</param>
		/// <param name="statusCallback">status for realtime status report while enrolling</param>
		/// <param name="captureStatusCallback">status feedback from <see cref="Capture"/>.
		/// Used to create responsive UI that can communicate with user in real-time.</param>
		void Enroll(out byte[] template, EnrollmentInfo enrollInfo, EnrollStatusCallback statusCallback, CaptureStatusCallback captureStatusCallback);

		/// <summary>
		/// Enrolls a subject by capturing a number of finger print scans defined by
		/// TorriBex.Biometric.FingerprintScanner.CaptureNumber and returns a set of
		/// templates from different providers for use with TorriBex.Biometric.IBiometricVerify.Verify()
		/// and TorriBex.Biometric.IBiometricMatch.Verify()
		/// </summary>
		/// <param name="templates">a single template from each provider for use with <see cref="IBiometricVerify.Verify"/>.</param>
		/// <param name="enrollInfo">specifies hand and fingers to be enrolled</param>
		/// <param name="statusCallback">status for realtime status report while enrolling</param>
		/// <param name="captureStatusCallback">status feedback from <see cref="Capture"/>.
		/// Used to create responsive UI that can communicate with user in real-time.</param>
		void Enroll(out List<byte[]> templates, EnrollmentInfo enrollInfo, EnrollStatusCallback statusCallback, CaptureStatusCallback captureStatusCallback);

		/// <summary>
		/// Cancels the enrollment process
		/// </summary>
		void CancelEnrollment();
	}
}
