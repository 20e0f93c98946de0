/*
 * Holds one row of the Crl table from a .qcrl SQLite file. The constructor loads the issuer and
 * both update times once. The object also keeps the file and the CrlId, so that SQLiteCrlStorage
 * can later query that list's entries.
 */
using System;
using Com.Evsator.PivCheck.Crl;
using Org.BouncyCastle.X509;
using log4net;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1.X509;
using System.Data.SQLite;
using System.Data.Common;
using System.IO;

namespace Com.Evsator.PivCheck.Crl.SQLite
{
	class SQLiteCrl: ICrl
	{
		private readonly FileInfo fileInfo;
		private readonly int recordId;
		private readonly X509Name issuer;

		private readonly DateTime thisUpdate;
		private readonly DateTime nextUpdate;

		/// <summary>
		/// Each object opens its own connection, so a lookup that finds n rows opens n further
		/// connections. The dates are read back through the Ticks format set in GetDbConnection.
		/// </summary>
		public SQLiteCrl(FileInfo fileInfo, int recordId)
        {
			this.fileInfo = fileInfo;
			this.recordId = recordId;
			using(DbConnection con = SQLiteCrlStorage.GetDbConnection(fileInfo))
			{
				con.Open();
				using(DbCommand com = con.CreateCommand())
				{
					com.CommandText = @"
SELECT
     IssuerDN,
     ThisUpdate,
     NextUpdate
 FROM
     Crl
 WHERE
     CrlId = @CrlId
";
					SQLiteCrlStorage.AddParameter(com, "@CrlId", recordId);
					using(DbDataReader dr = com.ExecuteReader())
					{
						dr.Read();
						issuer = new X509Name(dr.GetString(0));
						thisUpdate = dr.GetDateTime(1);
						nextUpdate = dr.GetDateTime(2);
					}
				}
			}
		}

		public FileInfo FileInfo
		{
			get
			{
				return fileInfo;
			}
		}

		public X509Name Issuer
		{
			get
			{
				return issuer;
			}
		}

		public int RecordId
		{
			get
			{
				return recordId;
			}
		}

		public DateTime ThisUpdate
		{
			get
			{
				return thisUpdate;
			}
		}

		public DateTime NextUpdate
		{
			get
			{
				return nextUpdate;
			}
		}
	}
}
