/*
 * Wraps one SQL Server database that stores user certificates keyed by the SHA-256 hex of the
 * certificate bytes, and turns each operation into a SQL string that MyData runs with the stored
 * connection string and application role. The constructor builds the connection string once. The
 * three certificate methods then hash the bytes with CertCheck.GetSha256Hash, build their SQL, and
 * report through ref parameters plus a bool. A false return means a null certificate, a hash
 * failure or a database exception, and the error text says which; a lookup that matches nothing
 * still returns true.
 */
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;

namespace VelocityCertCheck
{
	public class CDb
	{

		/// <summary>
		/// Built once in the constructor from the server and database names, so assigning the
		/// public name fields later does not change it, though m_strDbName is still read afresh to
		/// qualify table names in each query.
		/// </summary>
		private string m_strConn;

		public string m_strAppRole;

		public string m_strAppRolePassword;

		public string m_strDbName;

		public string m_strSqlServerName;

		public CDb(string strAppRole, string strAppRolePassword, string strDbName, string strSqlServerName)
		{

			this.m_strConn = "";
			this.m_strAppRole = "";
			this.m_strAppRolePassword = "";
			this.m_strDbName = "";
			this.m_strSqlServerName = "";
			this.m_strAppRole = strAppRole;
			this.m_strAppRolePassword = strAppRolePassword;
			this.m_strDbName = strDbName;
			this.m_strSqlServerName = strSqlServerName;
			// Must run after the assignments above, since the connection string is read from the
			// server and database fields.
			this.m_strConn = this.GetOleDbConnString();

		}

		private string GetOleDbConnString()
		{
			// Uses Windows authentication; Pooling=False keeps connections out of the pool, and a
			// connect attempt gives up after 15 seconds.
			return "Server=" + this.m_strSqlServerName + ";Database=" + this.m_strDbName + ";Trusted_Connection=yes" + ";Connect Timeout=15;Pooling=False";
		}

		/// <summary>
		/// Adds the SHA256, CertStatus, LastCheckDate and LastCheckStatus columns to
		/// UserCertificates where they are missing, and collects one message per column into
		/// strSqlResult. It returns false only when the batch throws; against a table that already
		/// has all four columns it returns true with four 'already exists' messages.
		/// </summary>
		public bool VerifyCertHashFields(ref string strSqlResult, ref string strDbError)
		{
			checked
			{
				bool result;
				strSqlResult = "";
				strDbError = "";
				// For each of the four fields the batch counts matching rows in
				// Information_Schema.columns, runs the ALTER TABLE through sp_executesql only when
				// the count is 0, and selects a one-line message, so repeating the call never adds
				// a column twice.
				string strSql = "DECLARE @intCount int\r\nDECLARE @strField nvarchar(256)\r\nDECLARE @strSql nvarchar(1000)\r\nDECLARE @intLoop int\r\nSELECT @intLoop = 1\r\nWHILE @intLoop <= 4\r\nBEGIN\r\n   SELECT @strField = \r\n       CASE @intLoop\r\n           WHEN 1 THEN 'SHA256'\r\n           WHEN 2 THEN 'CertStatus'\r\n           WHEN 3 THEN 'LastCheckDate'\r\n           WHEN 4 THEN 'LastCheckStatus'\r\n       END\r\n   SELECT @strSql = \r\n       CASE @intLoop\r\n           WHEN 1 THEN 'ALTER TABLE UserCertificates ADD SHA256 nvarchar(64)'\r\n           WHEN 2 THEN 'ALTER TABLE UserCertificates ADD CertStatus nvarchar(1)'\r\n           WHEN 3 THEN 'ALTER TABLE UserCertificates ADD LastCheckDate datetime'\r\n           WHEN 4 THEN 'ALTER TABLE UserCertificates ADD LastCheckStatus nvarchar(1)'\r\n       END\r\n   SELECT @intCount = count(*) FROM Information_Schema.columns WHERE\r\n   Table_name = 'UserCertificates' AND Column_name = @strField\r\n   IF @intCount > 0\r\n       BEGIN\r\n           SELECT @strField + ' already exists'\r\n       END\r\n   ELSE\r\n       BEGIN\r\n           EXEC sp_executesql @statement = @strSql\r\n           SELECT @strField + ' successfully added'\r\n       END\r\n   SELECT @intLoop = @intLoop + 1\r\nEND";
				DataSet objDS;
				try
				{
					objDS = MyData.GetOleDbDataSet(strSql, this.m_strConn, this.m_strAppRole, this.m_strAppRolePassword);
				}
				catch (Exception ex)
				{
					// The exception is recorded in, then cleared from, the Visual Basic Err
					// object; the message copied into strDbError is what the caller sees. The
					// methods below use the same pattern.
					ProjectData.SetProjectError(ex);
					Exception innerEx = ex;
					strDbError = "Exception: " + innerEx.Message;
					result = false;
					ProjectData.ClearProjectError();
					return result;
				}
				// Indexes 0 to 3, one per message the batch selects; an index for which
				// GetFirstRow finds no row is skipped rather than failing the call.
				int intLoop = 0;
				do
				{
					DataRow objRow = null;
					if (MyData.GetFirstRow(objDS, ref objRow, intLoop))
					{
						string strResult = MyData.GetDBValue(ref objRow, 0);
						if (Operators.CompareString(strResult, "", false) != 0)
						{
							// Messages are joined with '; ', e.g. 'SHA256 already exists;
							// CertStatus successfully added' after two passes.
							if (Operators.CompareString(strSqlResult, "", false) != 0)
							{
								strSqlResult = strSqlResult + "; " + strResult;
							}
							else
							{
								strSqlResult = strResult;
							}
						}
					}
					intLoop++;
				}
				while (intLoop <= 3);
				objDS = null;
				result = true;
				return result;
			}
		}

		/// <summary>
		/// Looks up the certificate row by its hash and fills the host user id, the names, the
		/// certificate type and the status code. Every output is reset first, so on return each
		/// holds either a found value or its default (-1 or an empty string). True with fFound
		/// false means the query ran but matched nothing.
		/// </summary>
		public bool GetVelocityCertStatus(byte[] bCert, ref bool fFound, ref long lngHostUserId, ref string strFirstName, ref string strLastName, ref string strStatus, ref string strDbError, [Optional] [DefaultParameterValue("")] ref string strCertType)
		{
			checked
			{
				bool result;
				strDbError = "";
				fFound = false;
				lngHostUserId = -1L;
				strFirstName = "";
				strLastName = "";
				strStatus = "";
				strCertType = "";
				if (bCert == null)
				{
					strDbError = "cert data is NULL";
					result = false;
				}
				else
				{
					string strHash = "";
					if (!CertCheck.GetSha256Hash(bCert, ref strHash, ref strDbError))
					{
						strDbError = "Error getting cert hash: " + strDbError;
						result = false;
					}
					else if (Operators.CompareString(strHash, "", false) == 0)
					{
						strDbError = "cert hash is blank";
						result = false;
					}
					else
					{
						// LEFT JOIN keeps a certificate even when no Users row matches its
						// HostUserId, so a match does not need the user to exist.
						string strSql = Conversions.ToString(Operators.ConcatenateObject("SELECT c.HostUserId,u.FirstName,u.LastName,c.CertificateType,c.CertStatus FROM " + this.m_strDbName + "..UserCertificates c LEFT JOIN " + this.m_strDbName + "..Users u ON c.HostUserId=u.HostUserId WHERE SHA256=", MyData.SqlForString(strHash, false)));
						DataSet objDS;
						try
						{
							objDS = MyData.GetOleDbDataSet(strSql, this.m_strConn, this.m_strAppRole, this.m_strAppRolePassword);
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							Exception innerEx = ex;
							strDbError = "Exception: " + innerEx.Message;
							result = false;
							ProjectData.ClearProjectError();
							return result;
						}
						DataRow objRow = null;
						// Only the first matching row is read, and it counts as found only when
						// HostUserId also reads as a long.
						if (MyData.GetFirstRow(objDS, ref objRow, 0) && MyData.GetLongDBValue(ref objRow, "HostUserId", ref lngHostUserId))
						{
							fFound = true;
							strFirstName = MyData.GetDBValue(ref objRow, "FirstName");
							strLastName = MyData.GetDBValue(ref objRow, "LastName");
							strCertType = MyData.GetDBValue(ref objRow, "CertificateType");
							strStatus = MyData.GetDBValue(ref objRow, "CertStatus");
							objRow = null;
							objDS = null;
							result = true;
						}
						else
						{
							// No row is not an error: the method still returns true, and the
							// caller tells the two cases apart by fFound.
							objRow = null;
							objDS = null;
							result = true;
						}
					}
				}
				return result;
			}
		}

		/// <summary>
		/// Writes the status code, the last-check code and the server's current time (GetDate())
		/// onto the certificate row that matches both the user id and the hash. intUpdateCount is 0
		/// before the call and afterwards holds what ExecOleDbNonQuery returns, reached through the
		/// alias below.
		/// </summary>
		public bool UpdateVelocityCertStatus(byte[] bCert, long lngUserId, CertCheck.enCertStatus eCertStatus, CertCheck.enLastCheckStatus eLastCheckStatus, ref int intUpdateCount, ref string strError)
		{
			checked
			{
				bool result;
				intUpdateCount = 0;
				strError = "";
				if (bCert == null)
				{
					strError = "cert data is NULL";
					result = false;
				}
				else
				{
					string strHash = "";
					if (!CertCheck.GetSha256Hash(bCert, ref strHash, ref strError))
					{
						strError = "Error getting cert hash: " + strError;
						result = false;
					}
					else if (Operators.CompareString(strHash, "", false) == 0)
					{
						strError = "cert hash is blank";
						result = false;
					}
					else
					{
						// Enum values become one-letter codes, e.g. Revoked gives 'R' and
						// GoodCheck gives 'G'; a value the mappers do not list gives an empty
						// string, which is still written.
						string strCertStatus = CertCheck.GetCertStatusDbValue(eCertStatus);
						string strLastCheckStatus = CertCheck.GetLastCheckStatusDbValue(eLastCheckStatus);
						// Both conditions must hold, so a hash registered under another HostUserId
						// updates no row.
						string strSql = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("UPDATE " + this.m_strDbName + "..UserCertificates SET CertStatus=", MyData.SqlForString(strCertStatus, true)), ", LastCheckStatus="), MyData.SqlForString(strLastCheckStatus, true)), ", LastCheckDate=GetDate() WHERE HostUserId="), lngUserId), " AND SHA256="), MyData.SqlForString(strHash, false)), ""), ""));
						try
						{
							ref int reference = ref intUpdateCount;
							string strSql2 = strSql;
							string connectionString = this.m_strConn;
							SqlConnection connection = null;
							reference = MyData.ExecOleDbNonQuery(strSql2, connectionString, ref connection, true, true, this.m_strAppRole, this.m_strAppRolePassword);
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							Exception innerEx = ex;
							strError = "Exception: " + innerEx.Message;
							result = false;
							ProjectData.ClearProjectError();
							return result;
						}
						result = true;
					}
				}
				return result;
			}
		}

		/// <summary>
		/// Finds the CredentialID of a credential whose MatchCode is the Uuid of the certificate
		/// with this hash, optionally filtered by host description. sCredId stays 0 when nothing
		/// matches, and the method still returns true then.
		/// </summary>
		public bool GetVelocityCredentialIdForCert(byte[] bCert, string strIgnoreDescription, int strIncludeDescription, ref int sCredId, ref string strDbError)
		{
			checked
			{
				bool result;
				strDbError = "";
				sCredId = 0;
				if (bCert == null)
				{
					strDbError = "cert data is NULL";
					result = false;
				}
				else
				{
					string strHash = "";
					if (!CertCheck.GetSha256Hash(bCert, ref strHash, ref strDbError))
					{
						strDbError = "Error getting cert hash: " + strDbError;
						result = false;
					}
					else if (Operators.CompareString(strHash, "", false) == 0)
					{
						strDbError = "cert hash is blank";
						result = false;
					}
					else
					{
						string strSql = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("SELECT CredentialID FROM " + this.m_strDbName + "..UserCredentials WHERE MatchCode IN (Select Uuid From UserCertificates Where SHA256=", MyData.SqlForString(strHash, false)), ")"));
						// An empty strIgnoreDescription adds no filter; otherwise credentials with
						// exactly that HostDescription are left out.
						if (Operators.CompareString(strIgnoreDescription, "", false) != 0)
						{
							strSql = Conversions.ToString(Operators.ConcatenateObject(strSql, Operators.ConcatenateObject(" AND HostDescription <> ", MyData.SqlForString(strIgnoreDescription, false))));
						}
						// Only the value 2 narrows the search to descriptions containing PIV; any
						// other number leaves it unfiltered.
						if (strIncludeDescription == 2)
						{
							strSql += " AND HostDescription LIKE '%PIV%'";
						}
						DataSet objDS;
						try
						{
							objDS = MyData.GetOleDbDataSet(strSql, this.m_strConn, this.m_strAppRole, this.m_strAppRolePassword);
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							Exception innerEx = ex;
							strDbError = "Exception: " + innerEx.Message;
							result = false;
							ProjectData.ClearProjectError();
							return result;
						}
						DataRow objRow = null;
						if (MyData.GetFirstRow(objDS, ref objRow, 0))
						{
							string text = "CredentialID";
							// Only the first row is read. The long read back is cast to int inside
							// the checked block and outside the try, so a CredentialID beyond int
							// range raises OverflowException to the caller.
							long value = (long)sCredId;
							bool longDBValue = MyData.GetLongDBValue(ref objRow, text, ref value);
							sCredId = (int)value;
							objRow = null;
							objDS = null;
							result = true;
						}
						else
						{
							objRow = null;
							objDS = null;
							result = true;
						}
					}
				}
				return result;
			}
		}
	}
}
