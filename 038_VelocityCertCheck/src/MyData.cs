using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace VelocityCertCheck
{
	/// <summary>
	/// Database helpers that CDb calls. The names keep their OLE DB form; the calls go through
	/// System.Data.SqlClient, and the application role is set on each connection before the query.
	/// </summary>
	public class MyData
	{
		/// <summary>
		/// Doubles each quote and wraps the result in quotes; a blank value becomes NULL when
		/// fNullForBlankString is set.
		/// </summary>
		public static object SqlForString(object str, bool fNullForBlankString = false)
		{
			if (Operators.ConditionalCompareObjectEqual(str, "", false) && fNullForBlankString)
			{
				return "NULL";
			}
			return "'" + Strings.Replace(Conversions.ToString(str), "'", "''") + "'";
		}

		public static string GetDBValue(ref DataRow rw, string strField)
		{
			return GetDBValue(rw[strField]);
		}

		public static string GetDBValue(ref DataRow rw, int intIndex)
		{
			return GetDBValue(rw[intIndex]);
		}

		/// <summary>DBNull becomes ""; any other value goes through CStr.</summary>
		public static string GetDBValue(object value)
		{
			return Information.IsDBNull(value) ? "" : Conversions.ToString(value);
		}

		/// <summary>On DBNull this returns false and leaves lngValue as it was.</summary>
		public static bool GetLongDBValue(ref DataRow rw, string strField, ref long lngValue)
		{
			if (Information.IsDBNull(rw[strField]))
			{
				return false;
			}
			lngValue = Conversions.ToLong(rw[strField]);
			return true;
		}

		/// <summary>
		/// Returns false with rw null when ds is null, the table index is out of range or the table
		/// has no rows.
		/// </summary>
		public static bool GetFirstRow(DataSet ds, ref DataRow rw, int intTableIndex = 0)
		{
			rw = null;
			if (ds != null && intTableIndex >= 0 && ds.Tables.Count > intTableIndex && ds.Tables[intTableIndex].Rows.Count > 0)
			{
				rw = ds.Tables[intTableIndex].Rows[0];
				return true;
			}
			return false;
		}

		private static void SetAppRole(SqlConnection conn, string strAppRole, string strAppRolePassword)
		{
			SqlCommand cmd = new SqlCommand("sp_setapprole", conn);
			cmd.CommandType = CommandType.StoredProcedure;
			cmd.Parameters.AddWithValue("@rolename", strAppRole);
			cmd.Parameters.AddWithValue("@password", strAppRolePassword);
			cmd.ExecuteNonQuery();
		}

		/// <summary>
		/// The role is set only when both role and password are non-blank. Every result set of the
		/// batch becomes one table of the DataSet.
		/// </summary>
		public static DataSet GetOleDbDataSet(string strSql, string strConn, string strAppRole, string strAppRolePassword)
		{
			using (SqlConnection conn = new SqlConnection(strConn))
			{
				conn.Open();
				if (strAppRole != "" && strAppRolePassword != "")
				{
					SetAppRole(conn, strAppRole, strAppRolePassword);
				}
				DataSet ds = new DataSet();
				new SqlDataAdapter(strSql, conn).Fill(ds);
				return ds;
			}
		}

		/// <summary>
		/// Opens conn when it is null; with fCloseConnection false the open connection stays in conn
		/// for the caller. strConnKey is a connection string, or a key of the config's connection strings.
		/// </summary>
		public static int ExecOleDbNonQuery(string strSql, string strConnKey, ref SqlConnection conn, bool fCloseConnection = true, bool fConnKeyIsConnectionString = false, string strAppRole = "", string strAppRolePassword = "")
		{
			string strCn = fConnKeyIsConnectionString ? strConnKey : ConfigurationManager.ConnectionStrings[strConnKey].ToString();
			if (conn == null)
			{
				conn = new SqlConnection(strCn);
				try
				{
					conn.Open();
				}
				catch (Exception)
				{
					conn.Close();
					conn = null;
					throw;
				}
			}
			try
			{
				if (strAppRole != "")
				{
					SetAppRole(conn, strAppRole, strAppRolePassword);
				}
				return new SqlCommand(strSql, conn).ExecuteNonQuery();
			}
			finally
			{
				if (fCloseConnection)
				{
					conn.Close();
				}
			}
		}
	}
}
