using System;
using System.Data.SqlClient;

namespace EnrollListener
{
	/// <summary>
	/// The key/value table [UserConfig] in the Velocity database through which the listener hands its
	/// settings (the UDF map) to the enrolment stations.
	/// </summary>
	public class Install
	{
		private static string ConnectionString(string sSqlServer, string sDb)
		{
			return "Server=" + sSqlServer + ";Database=" + sDb + ";Trusted_Connection=yes";
		}

		public static bool CreateConfigTable(string sSqlServer, string sDb, ref string sError)
		{
			return Execute(sSqlServer, sDb, "IF OBJECT_ID('UserConfig') IS NULL CREATE TABLE [UserConfig] ([Key] nvarchar(100) NOT NULL PRIMARY KEY, [Value] nvarchar(4000) NULL)", null, null, ref sError);
		}

		public static bool SetConfiguration(string sSqlServer, string sDb, string sKey, string sValue, ref string sError)
		{
			return Execute(sSqlServer, sDb, "DELETE FROM [UserConfig] WHERE [Key] = @Key; INSERT INTO [UserConfig] ([Key], [Value]) VALUES (@Key, @Value)", sKey, sValue, ref sError);
		}

		private static bool Execute(string sSqlServer, string sDb, string sSql, string sKey, string sValue, ref string sError)
		{
			sError = "";
			try
			{
				using (SqlConnection oConn = new SqlConnection(ConnectionString(sSqlServer, sDb)))
				using (SqlCommand oCmd = new SqlCommand(sSql, oConn))
				{
					if (sKey != null)
					{
						oCmd.Parameters.AddWithValue("@Key", sKey);
						oCmd.Parameters.AddWithValue("@Value", (object)sValue ?? DBNull.Value);
					}
					oConn.Open();
					oCmd.ExecuteNonQuery();
				}
				return true;
			}
			catch (Exception ex)
			{
				sError = ex.Message;
				Logger.ClientLogger.ErrorFormat("Install failed on {0}/{1}: {2}", sSqlServer, sDb, ex.Message);
				return false;
			}
		}
	}
}
