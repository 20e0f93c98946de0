namespace Com.Evsator.PivCheck.Crl
{
	/// <summary>
	/// Represents the status of certificate revocation.
	/// </summary>
	public enum RevocationStatus
	{
		/// <summary>
		/// The certificate was not found to be revoked.
		/// </summary>
		OK,
		
		/// <summary>
		/// We couldn't find a valid CRL, so we don't know if the certificate has been revoked or not.
		/// </summary>
		CrlNotFound,

		/// <summary>
		/// The CRL was out of date and we're not configured to tolerate this.
		/// </summary>
		CrlExpired,

		/// <summary>
		/// The certificate has indeed been revoked.
		/// </summary>
		Revoked
	}
}
