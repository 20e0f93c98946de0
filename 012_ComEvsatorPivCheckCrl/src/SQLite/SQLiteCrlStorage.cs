/*
 * Keeps revocation lists in SQLite files with a .qcrl extension: one Crl row per issuer and one
 * CrlEntry row per revoked serial. AddCrl creates the tables if needed and then writes or
 * refreshes a list inside one transaction. GetCrls(issuer) scans every .qcrl file in the folder
 * for that exact issuer string, and GetRevocationStatus runs a count query against each list it
 * finds. Serial numbers are stored and searched as the decimal text from BigInteger.ToString.
 */
using System;
using Com.Evsator.PivCheck.Crl;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Utilities.Collections;
using log4net;
using System.Security.Cryptography.X509Certificates;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1.X509;
using System.Data.SQLite;
using System.Data.Common;
using System.IO;

namespace Com.Evsator.PivCheck.Crl.SQLite
{

	public class SQLiteCrlStorage: ICrlStorage
	{
		private static readonly ILog _Logger = LogManager.GetLogger(typeof(SQLiteCrlStorage));

		private static ILog Logger
		{
			get
			{
				return _Logger;
			}
		}

		/// <summary>
		/// Receives the number of entries handled so far and the list's total entry count, once per
		/// revoked entry.
		/// </summary>
		public delegate void ProgressCallback(int current, int total);

		private readonly DirectoryInfo folder;

		public SQLiteCrlStorage(string folder)
		{
			this.folder = new DirectoryInfo(folder);
		}

		/// <summary>
		/// Writes crl into the file at fileInfo, not into the storage folder. progress must be
		/// non-null whenever the list has revoked entries, because it is invoked without a check.
		/// </summary>
		public void AddCrl(FileInfo fileInfo, X509Crl crl, ProgressCallback progress)
		{

			InitializeDatabase(fileInfo);
			using(SQLiteConnection conn = SQLiteCrlStorage.GetDbConnection(fileInfo))
			{
				conn.Open();
				// One transaction covers the Crl row and all of its entries, so a failure before
				// Commit leaves the file as it was.
				using(SQLiteTransaction tran = conn.BeginTransaction())
				{
					using(SQLiteCommand com = conn.CreateCommand())
					{
						com.Transaction = tran;

						// The second statement reads back the new key; because CrlId is INTEGER
						// PRIMARY KEY, it equals the rowid.
						com.CommandText =@"
INSERT INTO
     Crl 
VALUES (
     NULL,
     @IssuerDN,
     @ThisUpdate,
     @NextUpdate);

 SELECT 
      CrlId
 FROM 
      Crl
 WHERE 
      RowID = last_insert_rowid()";

						AddParameter(com, "@IssuerDN", crl.IssuerDN.ToString());
						AddParameter(com, "@ThisUpdate", crl.ThisUpdate);
						// It seems that some of our CRLs come without this field.
						if (crl.NextUpdate != null)
						{
							AddParameter(com, "@NextUpdate", crl.NextUpdate.Value);
						}
						else
						{
							AddParameter(com, "@NextUpdate", crl.ThisUpdate + new TimeSpan(1,12,0,0));
						}
						object crlId;
						try
						{
							crlId = com.ExecuteScalar();
						}
						catch(SQLiteException ex)
						{
							// UNIQUE(IssuerDN) sends a second list from the same issuer here. The
							// existing row gets the new dates and its CrlId is reused, while the
							// entries already stored under it stay in place. Any other database
							// error propagates.
							if (ex.ResultCode == SQLiteErrorCode.Constraint)
							{
								com.CommandText = @"
 UPDATE
     Crl
 SET
     ThisUpdate = @ThisUpdate,
     NextUpdate = @NextUpdate
 WHERE
     IssuerDN = @IssuerDN";
								// The command still holds the parameters bound for the insert.
								com.Parameters.Clear();
								AddParameter(com, "@ThisUpdate", crl.ThisUpdate);
								// It seems that some of our CRLs come without this field.
								if (crl.NextUpdate != null)
								{
									AddParameter(com, "@NextUpdate", crl.NextUpdate.Value);
								}
								else
								{
									AddParameter(com, "@NextUpdate", crl.ThisUpdate + new TimeSpan(1,12,0,0));
								}
								AddParameter(com, "@IssuerDN", crl.IssuerDN.ToString());
								com.ExecuteNonQuery();
								com.CommandText = "SELECT CrlId From Crl WHERE IssuerDN = @IssuerDN";
								com.Parameters.Clear();
								AddParameter(com, "@IssuerDN", crl.IssuerDN.ToString());
								crlId = com.ExecuteScalar();
							}
							else
							{
								throw;
							}
						}

						ISet revokedCertificates = crl.GetRevokedCertificates();
						if (revokedCertificates != null)
						{
							com.CommandText = @"
INSERT INTO
     CrlEntry 
VALUES (
     NULL,
     @CrlId,
     @SerialNumber,
     @RevocationDate)";
							com.Prepare();
							int count = 0;
							foreach (X509CrlEntry crlEntry in revokedCertificates)
							{
								com.Parameters.Clear();
								AddParameter(com, "@CrlId", crlId);
								AddParameter(com, "@SerialNumber", crlEntry.SerialNumber.ToString());
								AddParameter(com, "@RevocationDate", crlEntry.RevocationDate);
								// A serial already stored for this CrlId violates UNIQUE(CrlId,
								// SerialNumber) and is skipped, but it still counts toward
								// progress. For example, with 3 entries of which one is a
								// duplicate, progress sees 1/3, 2/3 and 3/3.
								try
								{
									com.ExecuteNonQuery();
								}
								catch(SQLiteException ex)
								{
									if (ex.ResultCode != SQLiteErrorCode.Constraint)
									{
										throw;
									}
								}
								progress(++count, revokedCertificates.Count);
							}
						}
						tran.Commit();
					}
				}
			}
		}

		public IList<ICrl> GetCrls()
		{
			throw (new Exception("The method or operation is not implemented."));
		}

		/// <summary>
		/// Matches the stored IssuerDN text exactly against issuer.ToString(). No .qcrl file, or no
		/// matching row, gives an empty list.
		/// </summary>
		public IList<ICrl> GetCrls(X509Name issuer)
		{
			IList<ICrl> result = new List<ICrl>();
			foreach (FileInfo fi in folder.GetFiles("*.qcrl"))
			{
				using (DbConnection con = GetDbConnection(fi))
				{
					con.Open();
					using (DbCommand com = con.CreateCommand())
					{
						com.CommandText = @"
SELECT
     CrlId
 FROM
     Crl
 WHERE
     IssuerDN = @IssuerDN
";
						AddParameter(com, "@IssuerDN", issuer.ToString());
						using (DbDataReader dr = com.ExecuteReader())
						{
							while (dr.Read())
							{
								ICrl crl = new SQLiteCrl(fi, dr.GetInt32(0));
								result.Add(crl);
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Follows the same order of checks as the BouncyCastle storage. No list gives CrlNotFound,
		/// and a list past NextUpdate gives CrlExpired unless useOutOfDateCrls is set. The first
		/// non-OK result stops the loop.
		/// </summary>
		public RevocationStatus GetRevocationStatus(X509Name issuer, Org.BouncyCastle.Math.BigInteger serialNumber, bool useOutOfDateCrls)
		{
			IList<ICrl> crls = GetCrls(issuer);
			RevocationStatus result = RevocationStatus.OK;
			DateTime now = DateTime.Now;
			Logger.DebugFormat("SQLiteCrlStorage - Found {0} CRLs for issuer {1}.", crls.Count, issuer);
			if (crls.Count == 0)
			{
				result = RevocationStatus.CrlNotFound;
			}
			else
			{
				foreach (SQLiteCrl crl in crls)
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
						using (DbConnection con = GetDbConnection(crl.FileInfo))
						{
							con.Open();
							using (DbCommand com = con.CreateCommand())
							{
								// Counts the entries for this list and serial whose revocation
								// date is not after now, so an entry dated later leaves the status
								// OK.
								com.CommandText = @"
SELECT 
     COUNT(*)
 FROM 
     CrlEntry
 WHERE 
     CrlEntry.CrlId = @CrlId AND 
     CrlEntry.SerialNumber = @SerialNumber AND
     CrlEntry.RevocationDate <= @Now
";
								AddParameter(com, "@CrlId", crl.RecordId);
								AddParameter(com, "@SerialNumber", serialNumber.ToString());
								AddParameter(com, "@Now", now);

								object scalar = com.ExecuteScalar();
								if (Convert.ToInt32(scalar) > 0)
								{
									result = RevocationStatus.Revoked;
								}
								Logger.DebugFormat("SQLiteCrlStorage - {0} was {1} on CRL", serialNumber, result == RevocationStatus.Revoked ? "found" : "not found");
							}
						}
					}
				}
			}
			return result;
		}

		internal static void AddParameter(DbCommand command, string name, object value)
		{
			DbParameter par = command.CreateParameter();
			par.ParameterName = name;
			par.Value = value;
			command.Parameters.Add(par);
		}

		/// <summary>
		/// Strips a leading file:\\ (7 characters) or file:\ (6 characters), so file:\\share\a.qcrl
		/// becomes share\a.qcrl. DateTimeFormat=Ticks sets how every DateTime in these tables is
		/// written and read.
		/// </summary>
		internal static SQLiteConnection GetDbConnection(FileInfo fileInfo)
		{
			string fullName = fileInfo.FullName;
			if (fullName.StartsWith(@"file:\\"))
			{
				fullName = fullName.Substring(7);
			}
			if (fullName.StartsWith(@"file:\"))
			{
				fullName = fullName.Substring(6);
			}
			string connectionString = string.Format(
				@"Data Source={0};Version=3;New=True;Compress=True;Legacy Format=False;DateTimeFormat=Ticks;",
				fullName);
			return new SQLiteConnection(connectionString);
		}

		/// <summary>
		/// IF NOT EXISTS makes this safe to repeat, which is why AddCrl calls it before every
		/// write. AddCrl relies on the UNIQUE constraints to detect a repeated issuer or serial.
		/// </summary>
		internal static void InitializeDatabase(FileInfo fileInfo)
		{
			using (DbConnection con = GetDbConnection(fileInfo))
			{
				con.Open();
				using (DbCommand com = con.CreateCommand())
				{
                    com.CommandText = @"
 CREATE TABLE IF NOT EXISTS Crl (
     CrlId INTEGER PRIMARY KEY, 
     IssuerDN VARCHAR(255) NOT NULL, 
     ThisUpdate DATETIME NOT NULL, 
     NextUpdate DATETIME NOT NULL, 
     UNIQUE(IssuerDN)
     ) ";
					com.ExecuteNonQuery();

					com.CommandText = @"
 CREATE TABLE IF NOT EXISTS CrlEntry (
     CrlEntryId INTEGER PRIMARY KEY, 
     CrlId NOT NULL, 
     SerialNumber VARCHAR(255) NOT NULL, 
     RevocationDate DATETIME,
     UNIQUE(CrlId, SerialNumber)
     ) ";
					com.ExecuteNonQuery();
				}
			}
		}
	}
}
