/*
 * Defines the store contract that BouncyCastleCrlStorage and SQLiteCrlStorage implement, and the
 * four outcomes of a revocation check.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1.X509;

namespace Com.Evsator.PivCheck.Crl
{
	public enum RevocationStatus
	{
		OK,
		CrlNotFound,
		CrlExpired,
		Revoked
	};

	public interface ICrlStorage
	{
		IList<ICrl> GetCrls();
		IList<ICrl> GetCrls(X509Name issuer);
		RevocationStatus GetRevocationStatus(X509Name issuer, Org.BouncyCastle.Math.BigInteger serialNumber, bool useOutOfDateCrls);
	}
}
