using System;

namespace TorriBex.Biometric.Templates
{
	/// <summary>
	/// Enumerates all known types of minutia
	/// </summary>
	public enum MinutiaType : byte
	{
		/// <summary>
		/// The minutia flags are not of either type including the ling and bif masks
		/// in case of ANSI INCITS 378-2004 Type II being ending or regular.
		/// </summary>
		Other = 0,

		/// <summary>
		/// Endnig minutia, Bit 1 set in case of ANSI INCITS 378-2004 minutiae types
		/// </summary> 
		Ending = 0x40,

		/// <summary>
		/// Bifurcation minutia, Bit 2 set in case of ANSI INCITS 378-2004 minutiae types
		/// </summary> 
		Bifurcation = 0x80
	}

}
