namespace TorriBex.Biometric
{
	#region Delegates

	/// <summary>
	/// the delegate type for callback function of enrollment finger status
	/// </summary>
	public delegate void EnrollStatusCallback(EnrollStatusInfo status);

	/// <summary>
	/// the delegate type for callback function of the status while 
	/// fingerprint is being captured
	/// </summary>
	public delegate void CaptureStatusCallback(CaptureStatusInfo status);

	#endregion
}
