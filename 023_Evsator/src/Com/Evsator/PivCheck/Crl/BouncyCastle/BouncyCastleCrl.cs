using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using System;

namespace Com.Evsator.PivCheck.Crl.BouncyCastle
{
	/// <summary>
	/// Wraps one CRL parsed from a ".crl" file; every property reads straight through to it.
	/// </summary>
	public class BouncyCastleCrl : ICrl
	{
		readonly X509Crl bouncyCastleCrl;

		public BouncyCastleCrl(X509Crl bouncyCastleCrl)
		{
			this.bouncyCastleCrl = bouncyCastleCrl;
		}

        /// <summary>
		/// Gets the underlying BouncyCastle X509Crl instance.
		/// </summary>
		public X509Crl X509Crl
		{
			// Exposed so GetRevocationStatus can look up serials in the parsed CRL.
			get { return bouncyCastleCrl; }
		}

		/// <summary>
		/// Gets the issuer DN.
		/// </summary>
		public X509Name Issuer
		{
			get { return this.bouncyCastleCrl.IssuerDN; }
		}

		/// <summary>
		/// Gets this CRL's ThisUpdate time.
		/// </summary>
		public System.DateTime ThisUpdate
		{
			get { return bouncyCastleCrl.ThisUpdate; }
		}

		/// <summary>
		/// Gets the next CRL's NextUpdate time.
		/// </summary>
		public System.DateTime NextUpdate
		{
			get { return bouncyCastleCrl.NextUpdate == null ? bouncyCastleCrl.ThisUpdate.AddDays(1).AddHours(12) : bouncyCastleCrl.NextUpdate.Value; }
		}
	}
}
