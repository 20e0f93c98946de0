namespace TorriBex.Biometric
{
	/// <summary>
	/// Known fingerprint template types by provider.
	/// </summary>
	public enum TemplateType
	{
		/// <summary>
		/// Proprietary ECRYPT MMF template
		/// </summary>
		MMF,

		/// <summary>
		/// Proprietary Cogent PIV template
		/// </summary>
		PIV,

		/// <summary>
		/// Proprietary Cogent iLO template
		/// </summary>
		ILO,

		/// <summary>
		/// ANSI INCITS 378-2004 compliant template
		/// </summary>
		ISO,

		/// <summary>
		/// Proprietary IriTech template format
		/// </summary>
		IriTechIris,

		/// <summary>
		/// PerfectTrust App Note compliant template
		/// </summary>
		MPK,

		/// <summary>
		/// Template format not yet known
		/// </summary>
		Unknown
	}
}
