namespace TorriBex.Biometric
{
	/// <summary>
	/// Fingerprint scanner states
	/// </summary>
	public enum ScannerStateEnum
	{
		/// <summary>
		/// Scanner is running
		/// </summary>
		Running = 0,

		/// <summary>
		/// Scanner is opening
		/// </summary>
		Opening = 1,

		/// <summary>
		/// Scanner is stopped
		/// </summary>
		Stopped = 2,
	}
}
