using System;
using System.Collections.Generic;

namespace TorriBex.Biometric
{
	/// <summary>
	/// Provides members for biometric fingerprint verification, used by a class
	/// that implements TorriBex.Biometric.FingerprintScanner.
	/// </summary>
	public interface IBiometricVerify
	{
		/// <summary>
		/// Verifies a person capturing a scan and matching the result against the defined
		/// template.
		/// </summary>
		/// <param name="template">a homogenous template for 1:1 and 1:N verification
		/// purposes obtained from IBiomtericEnroll.Enroll()</param>
		/// <param name="statusCallback">event argument containing information about the
		/// fingerprint capture progress</param>
		void Verify(byte[] template, CaptureStatusCallback statusCallback);

		/// <summary>
		/// Verifies a person capturing a scan and matching the result against the defined
		/// template.
		/// </summary>
		/// <param name="templates">list of templates provided by IBiomtericEnroll.Enroll()</param>
		/// <param name="statusCallback">event argument containing information about the
		/// fingerprint capture progress</param>
		void Verify(List<byte[]> templates, CaptureStatusCallback statusCallback);

		/// <summary>
		/// Verifies a person capturing a scan and matching the result against the defined
		/// template.
		/// </summary>
		/// <param name="templates">list of templates provided by IBiomtericEnroll.Enroll()</param>
		/// <param name="statusCallback">event argument containing information about the
		/// fingerprint capture progress</param>
		/// <param name="matchingTemplateIndex">If a match is found, then the index of the matching template within the templates is returned here</param>
		void Verify(List<byte[]> templates, CaptureStatusCallback statusCallback, out int? matchingTemplateIndex);

		/// <summary>
		/// Same as IBiometricVerify.Verify(List{Byte[]}, CaptureStatusCallback), but the captured image is also written to a-priori allocated space referenced in rawImage.
		/// </summary>
		/// <param name="templates">list of templates provided by IBiomtericEnroll.Enroll()</param>
		/// <param name="statusCallback">event argument containing information about the
		/// fingerprint capture progress</param>
		/// <param name="rawImage">a resulting parameter containing the bitmap from the image that matched the template, which is at a-priori allocated space referenced here, so that size of it does not have to be re-allocated</param>
		void Verify(List<byte[]> templates, CaptureStatusCallback statusCallback, byte[] rawImage);

		/// <summary>
		/// Verifies a person capturing a scan and matching the result against the defined
		/// template.
		/// </summary>
		/// <param name="templates">list of templates provided by IBiomtericEnroll.Enroll()</param>
		/// <param name="statusCallback">event argument containing information about the
		/// fingerprint capture progress</param>
		/// <param name="rawImage">a resulting parameter containing the bitmap from the image that matched the template, which is at a-priori allocated space referenced here, so that size of it does not have to be re-allocated</param>
		/// <param name="matchingTemplateIndex">If a match is found, then the index of the matching template within the templates is returned here</param>
		void Verify(List<byte[]> templates, CaptureStatusCallback statusCallback, byte[] rawImage, out int? matchingTemplateIndex);

		/// <summary>
		/// Cancels the verification process
		/// </summary>
		void CancelVerification();
	}
}
