/*
 * Wraps a parsed BouncyCastle X509Crl as an ICrl. Issuer and thisUpdate pass straight through, and
 * nextUpdate is filled in when the list has none.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Utilities.Collections;

namespace Com.Evsator.PivCheck.Crl.BouncyCastle
{
	public class BouncyCastleCrl: ICrl
	{
		private readonly X509Crl bouncyCastleCrl;

		public BouncyCastleCrl(X509Crl bouncyCastleCrl)
		{
			this.bouncyCastleCrl = bouncyCastleCrl;
		}

		/// <summary>
		/// Exposes the wrapped list so that GetRevocationStatus in BouncyCastleCrlStorage can look
		/// up revoked serial numbers on it.
		/// </summary>
		public X509Crl X509Crl
		{
			get
			{
				return bouncyCastleCrl;
			}
		}

		public X509Name Issuer
		{
			get
			{
				return bouncyCastleCrl.IssuerDN;
			}
		}

		public DateTime ThisUpdate
		{
			get
			{
				return bouncyCastleCrl.ThisUpdate;
			}
		}

		public DateTime NextUpdate
		{
			get
			{
				// A list without nextUpdate gets one and a half days after thisUpdate, as
				// SQLiteCrlStorage stores it.
				return bouncyCastleCrl.NextUpdate != null ? bouncyCastleCrl.NextUpdate.Value : bouncyCastleCrl.ThisUpdate + new TimeSpan(1,12,0,0);
			}
		}
	}
}
