namespace Evsator.Application.Framework
{
	/// <summary>
	/// Represents an enumeration that allows one to identify the results of the
	/// PKI-CRL check.
	/// </summary>
	public enum PkiResults
	{
		/// <summary>
		/// The PKI-CRL check was not configured correctly.
		/// </summary>
		NotConfigured,

		/// <summary>
		/// The PKI credential has been revoked.
		/// </summary>
		Revoked,

		/// <summary>
		/// The PKI credential was not revoked.
		/// </summary>
		NotRevoked,

		/// <summary>
		/// There was an unexpected error that prevented the PKI-CRL check from completing.
		/// </summary>
		Error,
		/// <summary>
		/// The check was postponed and not run.
		/// </summary>
		NotChecked,
		/// <summary>
		/// The PKI plug-in's spelling of NotRevoked.
		/// </summary>
		Success = NotRevoked,
		/// <summary>
		/// The PKI plug-in's spelling of Error.
		/// </summary>
		Unknown = Error
	}
}
