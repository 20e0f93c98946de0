using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// An enumeration for results relating to Twic Card Converter Lists (CCL).
	/// </summary>
	public enum TwicCclResults
	{
		/// <summary>
		/// The CCL server is not configured properly.
		/// </summary>
		NotConfigured,

		/// <summary>
		/// The twic card identifier has been found on the CCL.
		/// </summary>
		Found,

		/// <summary>
		/// The twic card identifier has NOT been found on the CCL.
		/// </summary>
		NotFound,

		/// <summary>
		/// There was an unexpected error that prevented the CCL check from completing.
		/// </summary>
		Error,
		/// <summary>
		/// The check was postponed and not run.
		/// </summary>
		NotChecked,
		/// <summary>
		/// The CCL plug-in's spelling of NotFound: the card isn't on the list.
		/// </summary>
		Verified = NotFound,
		/// <summary>
		/// The CCL plug-in's spelling of Found: the card is on the list.
		/// </summary>
		Failed = Found
	}
}
