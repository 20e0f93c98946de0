using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using Com.Evsator.PivCheck.Crl;
using log4net;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509;
using System.Data.SQLite;
using System.Linq;

namespace Com.Evsator.PivCheck.Crl.SQLite
{
	/// <summary>
	/// Stores each CRL in a SQLite file with the ".qcrl" extension. Each file holds at most one CRL
	/// per issuer DN, plus one entry row per revoked serial number.
	/// </summary>
	public class SQLiteCrlStorage : ICrlStorage
	{
		private static ILog Logger { get; set; } = LogManager.GetLogger(typeof(SQLiteCrlStorage));

		private readonly DirectoryInfo folder;

		/// <summary>
		/// Row Insert Template for "Crl" table.
		/// </summary>
		private const string InsertOrReplaceIntoCrl = @" INSERT OR REPLACE INTO
      Crl
  VALUES (
      NULL,
      @IssuerDN,
      @ThisUpdate,
      @NextUpdate) ";

		/// <summary>
		/// Row Insert Template for "CrlEntry" table.
		/// </summary>
		private const string InsertOrReplaceIntoCrlEntry = @" INSERT OR REPLACE INTO
      CrlEntry
  VALUES (
      NULL,
      @CrlId,
      @SerialNumber,
      @RevocationDate)";

		/// <summary>
		/// Row Select Template for "Crl" table.
		/// </summary>
		private const string SelectCrlIdFromCrl = @" SELECT CrlId
  FROM Crl
  WHERE IssuerDN = @IssuerDN ";

		/// <summary>
		/// Reports progress while CRL entries are added to storage.
		/// </summary>
		/// <param name="current">The current index of the CRL.</param>
		/// <param name="total">The total number of CRLs.</param>
		public delegate void ProgressCallback(int current, int total);

		/// <summary>
		/// Initializes a new instance of the <see cref="SQLiteCrlStorage"/> class.
		/// </summary>
		public SQLiteCrlStorage(string folder)
		{
			// Only GetCrls(issuer) reads this folder, and only its ".qcrl" files. AddCrl writes to
			// whatever file it is given, so that file must sit here to be found later.
			this.folder = new DirectoryInfo(folder);
		}

		/// <summary>
		/// Add CRL to the underlying CRL storage.
		/// </summary>
		/// <param name="fileInfo">SQLite CRL file.</param>
		/// <param name="crl">CRL to add to SQLite database CRL file.</param>
		/// <param name="progress">Progress indicator.</param>
		public void AddCrl(FileInfo fileInfo, X509Crl crl, ProgressCallback progress)
		{
			// Create the database for this file if it doesn't exist
			InitializeDatabase(fileInfo);

            // All rows for one CRL go in a single transaction. If anything throws before Commit,
            // disposing the transaction rolls back and no partial CRL is stored.
            using (SQLiteConnection conn = GetDbConnection(fileInfo))
			{
				conn.Open();
                using (SQLiteTransaction tran = conn.BeginTransaction())
                {
                    using (SQLiteCommand cmd = conn.CreateCommand())
                    {
                        cmd.Transaction = tran;
                        // UNIQUE(IssuerDN) with INSERT OR REPLACE means a second CRL from the same
                        // issuer replaces the existing row. With AUTOINCREMENT the replacement
                        // gets a new CrlId.
                        cmd.CommandText = InsertOrReplaceIntoCrl;
                        cmd.Parameters.Clear();
                        AddParameter(cmd, "@IssuerDN", crl.IssuerDN.ToString());
                        // NextUpdate is NOT NULL in the schema, so a CRL without one is given
                        // ThisUpdate plus 36 hours. Example: ThisUpdate Monday 08:00 becomes
                        // NextUpdate Tuesday 20:00.
                        AddParameter(cmd, "@NextUpdate", crl.NextUpdate == null ? crl.ThisUpdate.AddDays(1).AddHours(12) : crl.NextUpdate.Value);
                        AddParameter(cmd, "@ThisUpdate", crl.ThisUpdate);
                        cmd.ExecuteNonQuery();

                        // The id is read back by issuer because a replaced row has a new CrlId.
                        // The DN text must match the inserted string exactly.
                        cmd.CommandText = SelectCrlIdFromCrl;
                        cmd.Parameters.Clear();
                        AddParameter(cmd, "@IssuerDN", crl.IssuerDN.ToString());
                        var crlId = cmd.ExecuteScalar();

                        var revokedCertificates = crl.GetRevokedCertificates();
                        // A CRL listing no revoked certificates stores only its Crl row.
                        if (revokedCertificates != null)
                        {
                            cmd.CommandText = InsertOrReplaceIntoCrlEntry;
                            // The statement is prepared once and re-bound for each entry.
                            cmd.Prepare();

                            int i = 0;
                            foreach (X509CrlEntry entry in revokedCertificates)
                            {
                                cmd.Parameters.Clear();
                                AddParameter(cmd, "@CrlId", crlId);
                                // BigInteger.ToString() gives decimal text, which holds serials
                                // too long for any integer column. Lookups must format serials the
                                // same way.
                                AddParameter(cmd, "@SerialNumber", entry.SerialNumber.ToString());
                                AddParameter(cmd, "@RevocationDate", entry.RevocationDate);
                                // A serial repeated within one CRL replaces its earlier row
                                // through UNIQUE(CrlId, SerialNumber). Progress then receives a
                                // 1-based count and the entry total after each row.
                                cmd.ExecuteNonQuery();

                                // Report we added another certificate
                                progress(++i, revokedCertificates.Count);
                            }
                        }
                    }

                    tran.Commit();
                }
            }
		}

		/// <summary>
		/// Get the list of CRLs in the underlying CRL storage.
		/// </summary>
		/// <returns>CRLs from underlying storage.</returns>
		public IList<ICrl> GetCrls()
		{
			throw new Exception("The method or operation is not implemented.");
		}

		/// <summary>
		/// Get the list of CRLs in the underlying CRL storage.
		/// </summary>
		/// <returns>CRLs from underlying storage.</returns>
		public IList<ICrl> GetCrls(X509Name issuer)
		{
            var crls = new List<ICrl>();

			// Every ".qcrl" file is searched. Since the issuer is unique within a file, the result
			// holds at most one CRL per file.
			foreach (var fi in folder.GetFiles("*.qcrl"))
			{
				using (var conn = GetDbConnection(fi))
				{
					conn.Open();

					using (var cmd = conn.CreateCommand())
					{
						cmd.CommandText = @" SELECT
      CrlId
  FROM
      Crl
  WHERE
      IssuerDN = @IssuerDN ";
						// This is an exact text match on the DN's string form, not BouncyCastle's
						// Equivalent comparison.
						AddParameter(cmd, "@IssuerDN", issuer.ToString());

						using (var r = cmd.ExecuteReader())
							while (r.Read())
							{
								// Only the file and row id are kept; each revocation check opens
								// the file again.
								ICrl crl = new SQLiteCrl(fi, r.GetInt32(0));
								crls.Add(crl);
							}
					}
				}
			}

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

			Logger.DebugFormat("SQLiteCrlStorage - Found {0} CRLs for issuer {1}.", crls.Count, issuer);
			// With no stored CRL for the issuer, the status is CrlNotFound rather than OK.
			if (crls.Count == 0)
                result = RevocationStatus.CrlNotFound;
            else
                foreach (SQLiteCrl crl in crls)
                {
                    // The first non-OK result ends the scan, so an expired or revoking CRL decides
                    // the outcome and later CRLs are not read.
                    if (result != RevocationStatus.OK)
                        break;

                    // When useOutOfDateCrls is true, an expired CRL is still searched for the
                    // serial.
                    if (result == RevocationStatus.OK && crl.NextUpdate < utcNow)
					{
						if (Logger.IsDebugEnabled)
							Logger.DebugFormat("CRL is out of date.");
                        if (!useOutOfDateCrls)
                            result = RevocationStatus.CrlExpired;
					}

					if (result == RevocationStatus.OK)
					{
						using (var conn = GetDbConnection(crl.FileInfo))
						{
							conn.Open();

							using (DbCommand cmd = conn.CreateCommand())
							{
								// Only entries whose revocation date is at or before now count. A
								// future-dated entry leaves the status OK.
								cmd.CommandText = @" SELECT
      COUNT(*)
  FROM
      CrlEntry
  WHERE
      CrlEntry.CrlId = @CrlId AND
      CrlEntry.SerialNumber = @SerialNumber AND
      CrlEntry.RevocationDate <= @Now ";
								AddParameter(cmd, "@CrlId", crl.RecordId);
								AddParameter(cmd, "@SerialNumber", serialNumber.ToString());
								AddParameter(cmd, "@Now", utcNow);

								if (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
                                    result = RevocationStatus.Revoked;

								Logger.DebugFormat("SQLiteCrlStorage - {0} was {1} on CRL", serialNumber, result == RevocationStatus.Revoked ? "found" : "not found");
							}
						}
                    }
                }

            return result;
		}

		/// <summary>
		/// Parameters bind by name, so the order they are added in need not follow the SQL text;
		/// ThisUpdate and NextUpdate are added in swapped order.
		/// </summary>
		internal static void AddParameter(DbCommand command, string name, object value)
		{
            DbParameter p = command.CreateParameter();
            p.ParameterName = name;
            p.Value = value;
            command.Parameters.Add(p);
		}

		internal static SQLiteConnection GetDbConnection(FileInfo fileInfo)
		{
			var fileName = fileInfo.FullName;
			// The longer prefix is tested first. "file:\\" also starts with "file:\", so stripping
			// 6 characters first would leave a backslash.
			if (fileName.StartsWith(@"file:\\"))
				fileName = fileName.Substring(7);

			if (fileName.StartsWith(@"file:\"))
				fileName = fileName.Substring(6);

            // New=True creates a missing file. DateTimeFormat=Ticks stores DateTime values as tick
            // counts, so date comparisons in queries compare numbers.
            return new SQLiteConnection(string.Format("Data Source={0};Version=3;New=True;Compress=True;Legacy Format=False;DateTimeFormat=Ticks;", fileName));
		}

		/// <summary>
		/// Creates a SQLite data store for two tables supporting efficeint CRL lookup.
		/// </summary>
		/// <param name="fileInfo">SQLite CRL file.</param>
		internal static void InitializeDatabase(FileInfo fileInfo)
		{
			// The IF NOT EXISTS clauses let this run before every AddCrl without altering existing
			// tables or rows.
			using (DbConnection conn = GetDbConnection(fileInfo))
			{
				conn.Open();

                using (DbCommand cmd = conn.CreateCommand())
				{
					cmd.CommandText = @" CREATE TABLE IF NOT EXISTS Crl (
     CrlId INTEGER PRIMARY KEY AUTOINCREMENT, 
     IssuerDN VARCHAR(255) NOT NULL, 
     ThisUpdate DATETIME NOT NULL, 
     NextUpdate DATETIME NOT NULL,
     UNIQUE(IssuerDN)
     ) ";
					cmd.ExecuteNonQuery();

					cmd.CommandText = @" CREATE TABLE IF NOT EXISTS CrlEntry (
     CrlEntryId INTEGER PRIMARY KEY AUTOINCREMENT, 
     CrlId NOT NULL, 
     SerialNumber VARCHAR(255) NOT NULL, 
     RevocationDate DATETIME,
     UNIQUE(CrlId, SerialNumber) 
     ) ";
					cmd.ExecuteNonQuery();
				}
			}
		}
	}
}
