namespace TorriBex.Biometric
{
	/// <summary>
	/// Known fingerprint scanner models with drivers
	/// </summary>
	public enum FingerprintScannerType
	{
		/// <summary>
		/// Cogent CSD500 scanner or laptop model (embedded scanner)
		/// </summary>
		Cogent_CSD500E,

		/// <summary>
		/// Cogent CSD200 scanner
		/// </summary>
		Cogent_CSD200,

		/// <summary>
		/// Cogent CSD330 scanner
		/// </summary>
		Cogent_CSD330,

		/// <summary>
		/// Crossmatch Hamster III scanner
		/// </summary>
		Hamster_III,

		/// <summary>
		/// Crossmatch Hamster IV scanner
		/// </summary>
		Hamster_IV,

		/// <summary>
		/// Crossmatch Hamster IV scanner in Auto Mode
		/// </summary>
		Hamster_Auto,

		/// <summary>
		/// Futronic scanner
		/// </summary>
		Futronic_FS,

		/// <summary>
		/// UPEK Touch Chip scanner
		/// </summary>
		UPEK_TouchChip,

		/// <summary>
		/// UPEK scanner (PerfectTrust native API)
		/// </summary>
		UPEK_PTAPI,

		/// <summary>
		/// Digital Persona Uru.U Scanner
		/// </summary>
		DigitalPersona_UareU
	}
}
