/*
 * Answers revocation-list queries by parsing every *.crl file in one folder on each call. GetCrls
 * returns either all lists or only those whose issuer is equivalent to a given name, wrapping each
 * one in BouncyCastleCrl. GetRevocationStatus takes the lists for an issuer and checks each in
 * turn, first for freshness and then for the serial number. It stops at the first list that gives
 * a non-OK result.
 */
using System.Security.Cryptography.X509Certificates;
using System;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Utilities.Collections;
using System.IO;
using log4net;
using System.Collections;
using System.Collections.Generic;

namespace Com.Evsator.PivCheck.Crl.BouncyCastle
{

	public class BouncyCastleCrlStorage: ICrlStorage
	{
		private static readonly ILog _Logger = LogManager.GetLogger(typeof(BouncyCastleCrlStorage));

		private readonly DirectoryInfo folder;

		private static ILog Logger
		{
			get
			{
				return _Logger;
			}
		}

		public BouncyCastleCrlStorage(string folder)
		{
			this.folder = new DirectoryInfo(folder);
		}

		/// <summary>
		/// Issuers are compared with X509Name.Equivalent, not by string. ReadCrls yields every list
		/// in a file, so one file can contribute several matches.
		/// </summary>
		private IList<X509Crl> GetBouncyCastleCrls(X509Name issuer)
		{
			IList<X509Crl> crls = new List<X509Crl>();
			X509CrlParser parser = new X509CrlParser();
			// Files are read without caching, so every lookup pays the full parse
			// cost of all lists.
			foreach (FileInfo fi in folder.GetFiles("*.crl"))
			{
				using (FileStream fs = fi.Open(FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					foreach (X509Crl crl in parser.ReadCrls(fs))
					{
						if (crl.IssuerDN.Equivalent(issuer))
							crls.Add(crl);
					}
				}
			}
			return crls;
		}

		public IList<ICrl> GetCrls()
		{

			X509CrlParser parser = new X509CrlParser();
			IList<ICrl> result = new List<ICrl>();
			foreach (FileInfo fi in folder.GetFiles("*.crl"))
			{
				using (FileStream fs = fi.Open(FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					foreach (X509Crl crl in parser.ReadCrls(fs))
					{
						result.Add(new BouncyCastleCrl(crl));
					}
				}
			}
			return result;
		}

		public IList<ICrl> GetCrls(X509Name issuer)
		{
			IList<X509Crl> crls = GetBouncyCastleCrls(issuer);
			IList<ICrl> result = new List<ICrl>();
			foreach (X509Crl crl in crls)
			{
				result.Add(new BouncyCastleCrl(crl));
			}
			return result;
		}

		/// <summary>
		/// No matching list gives CrlNotFound. Otherwise the lists are checked in order: an
		/// out-of-date list gives CrlExpired unless useOutOfDateCrls is set, and a list naming the
		/// serial with a revocation date before now gives Revoked. Once the result leaves OK, later
		/// lists are never consulted.
		/// </summary>
		public RevocationStatus GetRevocationStatus(X509Name issuer, BigInteger serialNumber, bool useOutOfDateCrls)
		{
			IList<ICrl> crls = GetCrls(issuer);
			RevocationStatus result = RevocationStatus.OK;
			DateTime now = DateTime.Now;
			Logger.DebugFormat("BouncyCastleCrlStorage - Found {0} CRLs for issuer {1}.", crls.Count, issuer.ToString());
			if (crls.Count == 0)
			{
				result = RevocationStatus.CrlNotFound;
			}
			else
			{
				// The cast holds because GetCrls(issuer) builds only BouncyCastleCrl objects.
				foreach (BouncyCastleCrl crl in crls)
				{
					if (result != RevocationStatus.OK)
					{
						break;
					}
					if (result == RevocationStatus.OK && crl.NextUpdate < now)
					{
						if (Logger.IsDebugEnabled)
						{
							Logger.DebugFormat("CRL is out of date.");
						}
						if (!useOutOfDateCrls)
						{
							result = RevocationStatus.CrlExpired;
						}
					}
					if (result == RevocationStatus.OK)
					{
						X509CrlEntry crlEntry = crl.X509Crl.GetRevokedCertificate(serialNumber);
						Logger.DebugFormat("BouncyCastleCrlStorage - {0} was {1} on CRL", serialNumber.ToString(), crlEntry != null ? "found" : "not found");
						if (crlEntry != null)
						{
							DateTime crlRevocationDate = crlEntry.RevocationDate;
							// An entry whose revocation date equals or follows now leaves the
							// status OK.
							if (crlRevocationDate.CompareTo(now) < 0)
							{
								result = RevocationStatus.Revoked;
							}
						}
					}
				}
			}
			return result;
		}
	}
}
