namespace TorriBex.Biometric
{
	/// <summary>
	/// Fingerprint capture status
	/// </summary>
	public enum FingerStatus
	{
		/// <summary>
		/// Fingerprint scanned successfully
		/// </summary>
		CSI_OK = 0,

		/// <summary>
		/// Verification in progress
		/// </summary>
		CSI_VERIFICATION = 1,

		/// <summary>
		/// Enrollment in progress
		/// </summary>
		CSI_ENROLLMENT = 2,

		/// <summary>
		/// Some other error occured with the fingerprint scanner
		/// </summary>
		CSI_ERROR = -1,

		/// <summary>
		/// No finger on the fingerprint reader
		/// </summary>
		CSI_IMAGE_NOFINGER = -10,
		/// <summary>
		/// The fingerprint is too far to the right.
		/// </summary>
		CSI_IMAGE_TOORIGHT = -11,

		/// <summary>
		/// The fingerprint is too much to the left
		/// </summary>
		CSI_IMAGE_TOOLEFT = -12,

		/// <summary>
		/// The fingerprint is too high
		/// </summary>
		CSI_IMAGE_TOOHIGH = -13,

		/// <summary>
		/// The fingerprint is too low
		/// </summary>
		CSI_IMAGE_TOOLOW = -14,

		/// <summary>
		/// The fingerprint is too small
		/// </summary>
		CSI_IMAGE_TOOSMALL = -15,

		/// <summary>
		/// Calibration pending
		/// </summary>
		CSI_IMAGE_NEEDCALIBRATE = -16,

		/// <summary>
		/// The core region of the print is placed too high or too low. The meaning of -19 is not
		/// defined by the shown code.
		/// </summary>
		CSI_IMAGE_CORE_TOOHIGH = -17,
		CSI_IMAGE_CORE_TOOLOW = -18,
		CSI_IMAGE_NOOBJECT = -19,

		/// <summary>
		/// The fingerprint image is too bright
		/// </summary>
		CSI_IMAGE_TOOLIGHT = -20
	}
}
