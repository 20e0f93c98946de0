using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509;
using System;
using System.Collections.Generic;
using System.IO;
using log4net;

namespace Com.Evsator.PivCheck.Crl.BouncyCastle
{
	/// <summary>
	/// Reads and parses the ".crl" files in the folder again on every call; nothing is kept between
	/// calls.
	/// </summary>
	public class BouncyCastleCrlStorage : ICrlStorage
	{
		static readonly ILog _Logger = LogManager.GetLogger(typeof(BouncyCastleCrlStorage));
		static ILog Logger { get { return BouncyCastleCrlStorage._Logger; } }

		private readonly DirectoryInfo folder;

		/// <summary>
		/// Initializes a new instance of the <see cref="BouncyCastleCrlStorage"/> class.
		/// </summary>
		/// <param name="folder">The String containing the pathname of the folder/directory to use for CRLs.</param>
		public BouncyCastleCrlStorage(string folder)
		{
			this.folder = new DirectoryInfo(folder);
		}

		/// <summary>
		/// Retrieves CRL file contents and attempts to parse them into CRL object instances.
		/// </summary>
		/// <returns>List of BouncyCastleCrl instances.</returns>
		private IList<X509Crl> GetBouncyCastleCrls(X509Name issuer)
		{
			IList<X509Crl> crls = new List<X509Crl>();

			// Load each CRL file into the cached CRL's...
			X509CrlParser x509Parser = new X509CrlParser();

			foreach (var fi in folder.GetFiles("*.crl"))
			{
				using (Stream crlFile = fi.Open(FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					// A single file may contain several CRLs, and each one is tested against the
					// issuer.
					foreach(X509Crl crl in x509Parser.ReadCrls(crlFile))
                    {
                        // Equivalent compares names by value rather than by their string form,
                        // unlike the text match in the SQLite store.
                        if (crl.IssuerDN.Equivalent(issuer))
                        {
                            crls.Add(crl);
                        }
                    }
				}
			}
			return crls;
		}

		/// <summary>
		/// Get the list of CRLs in the underlying CRL storage.
		/// </summary>
		/// <returns>CRLs from underlying storage.</returns>
		public IList<ICrl> GetCrls()
		{
			// Load each CRL file into the cached CRL's..
			X509CrlParser x509Parser = new X509CrlParser();
		    IList<ICrl> crls = new List<ICrl>();

			// Returns every CRL in every file, regardless of issuer.
			foreach (var fi in folder.GetFiles("*.crl"))
				using (Stream crlFile = fi.Open(FileMode.Open, FileAccess.Read, FileShare.Read))
					foreach(X509Crl crl in x509Parser.ReadCrls(crlFile))
						crls.Add(new BouncyCastleCrl(crl));

		    return crls;
		}

		public IList<ICrl> GetCrls(X509Name issuer)
		{
            IList<X509Crl> bouncyCastleCrls = GetBouncyCastleCrls(issuer);
		    IList<ICrl> crls = new List<ICrl>();

		    foreach (var bouncyCastleCrl in bouncyCastleCrls)
		        crls.Add(new BouncyCastleCrl(bouncyCastleCrl));

			return crls;
        }

		/// <summary>
		/// Checks the CRL storage for the specifed issuer and serial number to determine the revocation status of the certificate.
		/// </summary>
		/// <param name="issuer">Issuer of the certificate being validated.</param>
		/// <param name="serialNumber">Serial number of the certificate to validate</param>
		/// <param name="useOutOfDateCrls">True if CRLs can be used that are older than the NextUpdate date and time; otherwise, false.</param>
		/// <returns>A RevocationStatus value.</returns>
		public RevocationStatus GetRevocationStatus(X509Name issuer, BigInteger serialNumber, bool useOutOfDateCrls)
		{
			var crls = GetCrls(issuer);
			var result = RevocationStatus.OK;
			var utcNow = DateTime.UtcNow;

			Logger.DebugFormat("BouncyCastleCrlStorage - Found {0} CRLs for issuer {1}.", crls.Count, issuer.ToString());
			if (crls.Count == 0)
                result = RevocationStatus.CrlNotFound;
            else
                foreach (BouncyCastleCrl crl in crls)
                {
                    // The first non-OK result ends the scan, so later CRLs are not consulted.
                    if (result != RevocationStatus.OK)
                        break;

                    // An expired CRL is still searched when useOutOfDateCrls is true.
                    if (result == RevocationStatus.OK && crl.NextUpdate < utcNow)
					{
						if (Logger.IsDebugEnabled)
							Logger.DebugFormat("CRL is out of date.");
                        if (!useOutOfDateCrls)
                            result = RevocationStatus.CrlExpired;
					}

					if (result == RevocationStatus.OK)
					{
						// A null entry means the serial is not listed on this CRL.
						var entry = crl.X509Crl.GetRevokedCertificate(serialNumber);

						Logger.DebugFormat("BouncyCastleCrlStorage - {0} was {1} on CRL", serialNumber.ToString(), entry != null ? "found" : "not found");

						if (entry != null)
						{
							// The comparison is strictly earlier than now, so an entry dated
							// exactly now does not count as revoked here.
							if (entry.RevocationDate.CompareTo(utcNow) < 0)
                                result = RevocationStatus.Revoked;
						}
					}
                }

            return result;
        }
	}
}
