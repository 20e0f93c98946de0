using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// Specifies various modes in which a reader maybe operated within a
	/// TWIC authentication session.
	/// </summary>
	[Serializable]
    public enum TwicModes
    {
		/// <summary>
		/// Not configured.
		/// </summary>
        None,

		/// <summary>
		/// Mode 1 authentication.
		/// </summary>
        Mode1,

		/// <summary>
		/// Mode 2 authentication.
		/// </summary>
        Mode2,

		/// <summary>
		/// Mode 3 authentication.
		/// </summary>
        Mode3,

		/// <summary>
		/// Mode 4 authentication.
		/// </summary>
        Mode4,

		/// <summary>
		/// Mode NON-TWIC smart card authentication.
		/// </summary>
        NonTwic,

		/// <summary>
		/// Registratrion mode.
		/// </summary>
        Registration
    }
}
