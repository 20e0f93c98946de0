/*
 * A read-only view of one revocation list: its issuer and its update window.
 */
using System;
using Org.BouncyCastle.Asn1.X509;

namespace Com.Evsator.PivCheck.Crl
{
	public interface ICrl
	{
		X509Name Issuer
		{
			get;
		}
		DateTime ThisUpdate
		{
			get;
		}
		DateTime NextUpdate
		{
			get;
		}
	}
}
