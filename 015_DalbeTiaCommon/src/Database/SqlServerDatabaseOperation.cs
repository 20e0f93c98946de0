/*
 * Wraps one SqlCommand run over a connection borrowed from ConnectionPool. The constructor builds
 * the command, reads an optional numRetries app setting and takes a pooled connection that matches
 * the connection string and application role. Callers then set CommandText, CommandType and
 * Parameters, call one Execute method, and dispose to hand the connection back. Each Execute
 * method reattaches the pooled SqlConnection on every attempt and tries up to NumRetries times,
 * logging each failure.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using DalbeTia.Common.BaseObjects;
using DalbeTia.Common.Configuration;
using DalbeTia.Common.Log;

#pragma warning disable 219,168

namespace DalbeTia.Common.Database
{
    #region SqlSeverDatabaseOperation
	public sealed class SqlServerDatabaseOperation : DatabaseOperationInterface, IDisposable
	{
		#region Ctor
		~SqlServerDatabaseOperation()
		{
			Dispose();
		}
        //without app role
        public SqlServerDatabaseOperation(bool noAppRole)
            : this(GlobalResource.Instance.ConnectionString, string.Empty, string.Empty)
        { 
        }

        //with Approle, but not commandtext
        public SqlServerDatabaseOperation()
            : this(GlobalResource.Instance.ConnectionString, GlobalResource.Instance.ApplicationRole, string.Empty)
        {
        }
        
        //without app role, without cmd text
        public SqlServerDatabaseOperation(string connectionString) 
            : this(connectionString, string.Empty, string.Empty)
        {
        }


        /// <summary>
        /// This default holds when the numRetries setting is absent, cannot be parsed or is not
        /// above zero.
        /// </summary>
        int _numRetries = 1;
        string _connString = string.Empty;

		public SqlServerDatabaseOperation(string connectionString, string appRole, string commandText)
		{
			try
			{
				_cmd			= new System.Data.SqlClient.SqlCommand();

				ConnectionString = connectionString;
				CommandText		= commandText;

				int numRetries;
				if (int.TryParse(ConfigurationManager.AppSettings["numRetries"], out numRetries))
					NumRetries = numRetries;

				// AquireConnection loops until it has a connection. Any exception here is only
				// logged, so _conn can stay null, and every later Execute attempt then fails at
				// _conn.SqlCon.
				_conn = ConnectionPool.Instance.AquireConnection(connectionString, appRole);
			}
			catch (Exception ex)
			{
                Logger.Instance.WriteException(ex);
			}
        }
        #endregion

		#region Methods
		public bool ExecuteNonQuery()
		{
			bool success = false;
			DataSet ds = new DataSet();

			// Returns false rather than throwing once every attempt has failed.
			for (int i = 0; i < NumRetries && success == false; i++)
			{
				try
				{
					_cmd.Connection = _conn.SqlCon;
					_cmd.ExecuteNonQuery();

					success = true;
				}
				catch (Exception ex)
				{
					Logger.Instance.WriteException(ex, string.Format("{0} of {1} database attempts", i + 1, NumRetries));
				}
			}

			return success;
		}

		/// <summary>
		/// Returns the filled table; when every attempt fails, the last attempt's exception is thrown.
		/// </summary>
		public DataTable ExecuteDataTable()
		{
			bool success = false;
			DataTable dt = new DataTable();

			for (int i = 0; i < NumRetries && success == false; i++)
			{
				try
				{
					_cmd.Connection = _conn.SqlCon;

					SqlDataAdapter adapter = new SqlDataAdapter(_cmd);
					adapter.Fill(dt);

					success = true;
				}
				catch (Exception ex)
				{
					Logger.Instance.WriteException(ex, string.Format("{0} of {1} database attempts", i + 1, NumRetries));
					// Worked count: with NumRetries 3, failures on attempts 1 and 2 are logged and
					// retried, and the third failure is rethrown.
					if (i + 1 >= NumRetries)
						throw;
				}
			}

			return dt;
		}
		
		public object ExecuteScalar()
		{
			object o = null;

			// A null result, which SqlCommand.ExecuteScalar gives for an empty result set, is
			// treated like a failure, so such a query runs NumRetries times and returns null.
			for (int i = 0; i < NumRetries && o == null; i++)
			{
				try
				{
					_cmd.Connection = _conn.SqlCon;
					o = _cmd.ExecuteScalar();
				}
				catch (Exception ex)
				{
					Logger.Instance.WriteException(ex, string.Format("{0} of {1} database attempts", i + 1, NumRetries));
	}
			}

			return o;
}
		#endregion
		#region IDisposable Members

		public void Dispose()
		{
			try
			{
				// The pool hands out ids starting at 1, so 0 is never a pooled id. Clearing _conn
				// makes a second Dispose skip the release, and the SqlConnection is left open for
				// reuse.
				if (_conn != null && _conn.PoolId > 0)
				{				
					ConnectionPool.Instance.ReleaseConnection(_conn.PoolId);
					_conn = null;
				}

                if (_cmd != null)
                    _cmd.Dispose();

				// Keeps the finalizer from running Dispose again once this call has got this far.
				GC.SuppressFinalize(this);
			}
			catch (Exception ex)
			{
				Logger.Instance.WriteException(ex);
            }
		}

		#endregion

		#region Props
		public SqlConnection Connection
		{
			// Throws NullReferenceException when no connection was acquired, or after Dispose.
			get { return _conn.SqlCon; }
		}

		public int NumRetries
		{
			get { return _numRetries; }
			set
			{
				if (value > 0)
					_numRetries = value;
			}
		}

		/// <summary>
		/// Changing this after construction does not change which pooled connection the commands
		/// run on.
		/// </summary>
		public string ConnectionString
		{
			get { return _connString; }
			set { _connString = value; }
		}

		public string CommandText
		{
			get { return _cmd.CommandText; }
			set { _cmd.CommandText = value; }
		}

		public int CommandTimeout
		{
			get { return _cmd.CommandTimeout; }
			set { _cmd.CommandTimeout = value; }
		}

		public SqlParameterCollection Parameters
		{
			get { return _cmd.Parameters; }
		}

		public CommandType CommandType
		{
			get { return _cmd.CommandType; }
			set { _cmd.CommandType = value; }
		}
		#endregion

		DbConnection _conn;
		SqlCommand _cmd;
	}
	#endregion
}
