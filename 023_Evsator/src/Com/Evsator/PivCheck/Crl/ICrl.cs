using Org.BouncyCastle.Asn1.X509;
using System;

namespace Com.Evsator.PivCheck.Crl
{
	/// <summary>
	/// The basis for any CRL instance of CRL storage.
	/// </summary>
	public interface ICrl
	{
		/// <summary>
		/// Gets the issuer DN.
		/// </summary>
		X509Name Issuer { get; }

		/// <summary>
		/// Gets this CRL's ThisUpdate time.
		/// </summary>
		DateTime ThisUpdate { get; }

		/// <summary>
		/// Gets the next CRL's NextUpdate time.
		/// </summary>
		DateTime NextUpdate { get; }
	}

	/// <summary>
	/// The basis for any CRL storage.
	/// </summary>
	public interface ICrlStorage
	{
		/// <summary>
		/// Get the list of CRLs in the underlying CRL storage.
		/// </summary>
		/// <returns>CRLs from underlying storage.</returns>
		System.Collections.Generic.IList<ICrl> GetCrls();
		/// <summary>
		/// Get the list of CRLs in the underlying CRL storage.
		/// </summary>
		/// <returns>CRLs from underlying storage.</returns>
		System.Collections.Generic.IList<ICrl> GetCrls(X509Name issuer);

		/// <summary>
		/// Checks the CRL storage for the specifed issuer and serial number to determine the revocation status of the certificate.
		/// </summary>
		/// <param name="issuer">Issuer of the certificate being validated.</param>
		/// <param name="serialNumber">Serial number of the certificate to validate</param>
		/// <param name="useOutOfDateCrls">True if CRLs can be used that are older than the NextUpdate date and time; otherwise, false.</param>
		/// <returns>A RevocationStatus value.</returns>
		RevocationStatus GetRevocationStatus(X509Name issuer, Org.BouncyCastle.Math.BigInteger serialNumber, bool useOutOfDateCrls);
	}
}
