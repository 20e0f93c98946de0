using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Threading;
using DalbeTia.Common.Log;

#pragma warning  disable 219,168


namespace DalbeTia.Common.Database
{
    #region DbConnection
    /// <summary>
    /// Encapsulation of a SqlClient DB Connection which contains
    /// a unique identifier, a flag indicating if it is in use, and the state...
    /// </summary>
    public class DbConnection
    {
        public int PoolId { get; set; }
        public System.Data.SqlClient.SqlConnection SqlCon { get; set; }
        public bool InUse { get; set; }
        public string AppRole { get; set; }
        public string ConnectionString { get; set; }

        public DbConnection(string connectionString, string appRole, int id)
        {
            SqlCon = new System.Data.SqlClient.SqlConnection(connectionString);
            PoolId = id;
            AppRole = appRole;
            ConnectionString = connectionString;
        }
    }
    #endregion

    /// <summary>
    /// Singleton pool of open SqlConnections. Every method that touches _pool takes the writer
    /// lock. InUse marks a connection that is lent out until ReleaseConnection is called.
    /// </summary>
    public class ConnectionPool
    {
        #region Singleton accessor
        public static ConnectionPool Instance
        {
            get
            {
                if (_instance == null) 
                    _instance = new ConnectionPool();
                
                return _instance;
            }
        }

        protected ReaderWriterLock PadLock
        {
            get { return _padLock; }
        }
        #endregion
        
        #region Ctor
        static ConnectionPool() { }

        /// <summary>
        /// Opens PoolSize connections on first use of Instance.
        /// </summary>
        private ConnectionPool()
        {
            InitializePool();
        }
        #endregion

        #region Methods
        /// <summary>
        /// Create connections to a database using the parameters
        /// from application configuration file. This function needs to
        /// to be called before you can use to POOLED connection object
        /// </summary>
        private void InitializePool()
        {
            // The lock is reentrant. CleanupPool takes it again on this thread, and
            // AquireConnection calls this method while already holding it.
            PadLock.AcquireWriterLock(Timeout.Infinite);

            try
            {
                if (_pool != null)
                    CleanupPool();

                _pool = new List<DbConnection>();

                int poolSize;
                // If dbPoolSize is missing, non-numeric or not positive, the default of 10 stays,
                // because the PoolSize setter ignores values of 0 or less.
                if (int.TryParse(ConfigurationManager.AppSettings["dbPoolSize"], out poolSize))
                    PoolSize = poolSize;

                // Initial connections all use the global connection string and role. Requests for
                // any other string or role grow the pool on demand.
                string connectionString = GlobalResource.Instance.ConnectionString;
                string appRole = GlobalResource.Instance.ApplicationRole;

                for (int index = 0; index < PoolSize; index++)
                    AddConnectionToPool(connectionString, appRole);
            }
            catch (Exception ex)
            {
                Logger.Instance.WriteException(ex);
            }

            PadLock.ReleaseWriterLock();
        }

        /// <summary>
        ///  Open a new connection and add it to the pool
        /// </summary>
		private DbConnection AddConnectionToPool(string connectionString, string appRole)
		{
			DbConnection dbConnNew = null;

			try
			{
				if (!string.IsNullOrEmpty(connectionString))
				{
					// Ids start at 1 and follow _nextPoolId, which never restarts. _numConnectionsInPool
					// also rises for connections that then fail to open.
					_numConnectionsInPool++;
					dbConnNew = new DbConnection(connectionString, appRole, ++_nextPoolId);
					dbConnNew.InUse = false;

					dbConnNew.SqlCon.Open();	//the sqlcommand, whne ran opens the connection then
										//when it closes, the connection is closed, hence we need to keep
										//openinng it over and over whenever its used.

					if (dbConnNew.SqlCon.State == ConnectionState.Open)
					{
						// The appRole value is sent as the role password; the role name is fixed.
						// A failure to set the role is only logged, and the connection still joins
						// the pool.
						if (!string.IsNullOrEmpty(dbConnNew.AppRole))
						{
							try
							{
								System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(string.Empty, dbConnNew.SqlCon);
								cmd.CommandType = CommandType.StoredProcedure;
								cmd.CommandText = "sp_SetAppRole";
								cmd.Parameters.AddWithValue("@RoleName", "Velocity Users");
								cmd.Parameters.AddWithValue("@Password", dbConnNew.AppRole);
								cmd.ExecuteNonQuery();
							}
							catch (Exception ex)
							{
								Logger.Instance.WriteLog("Unable to set application role");
								Logger.Instance.WriteException(ex);
							}
						}

						_pool.Add(dbConnNew);
					}
					else
						dbConnNew = null;
				}
			}
			catch (Exception ex)
			{
				// Returning null makes AquireConnection go round its loop again.
				dbConnNew = null;
				Logger.Instance.WriteException(ex);
			}

			return dbConnNew;
		}


        /// <summary>
        ///  Cleanup all the pool connections
        /// </summary>
        private void CleanupPool()
        {
            try
            {
                PadLock.AcquireWriterLock(Timeout.Infinite);
                foreach (DbConnection dbConn in _pool)
                    dbConn.SqlCon.Close();

                // The count restarts at 0 after the pool is rebuilt; ids keep rising.
                _numConnectionsInPool = 0;

                PadLock.ReleaseWriterLock();
            }
            catch (Exception ex)
            {
                Logger.Instance.WriteException(ex);
            }

            _pool = null;
        }
        #endregion

        #region Public methods
		/// <summary>
		/// Get a connection from the pooled database connection
		/// and mark it as used.
		/// </summary>
		/// <returns> new created DB connection </returns>
		public DbConnection AquireConnection(string connectionString, string appRole)
		{
			DbConnection dbConn = null;
			int sleepTryCount = 0;

			if (string.IsNullOrEmpty(connectionString))
				throw new ArgumentException("Connection string is empty.", "connectionString");

			PadLock.AcquireWriterLock(Timeout.Infinite);

			try
			{
			do
			{
				//if the string doesn't match spec, make new one
				foreach (DbConnection connection in _pool)
				{
					// Both the connection string and the role are compared ignoring case.
					if (!connection.InUse && connection.SqlCon.State == System.Data.ConnectionState.Open && connection.ConnectionString.Equals(connectionString, StringComparison.CurrentCultureIgnoreCase) && connection.AppRole.Equals(appRole, StringComparison.CurrentCultureIgnoreCase))
					{
						connection.InUse = true;
						dbConn = connection;
						break;
					}
				}

				if (dbConn == null)
				{
					// Once more than 20 connections have been created, the pool stops growing and
					// waits. Worked count: sleepTryCount goes 1 to 6 over six one-second sleeps,
					// and the seventh pass rebuilds the pool. The lock is let go during each sleep,
					// so ReleaseConnection can run meanwhile.
					if (_numConnectionsInPool > 20)	//wait and try to find one, even if we have to close all connections
					{
						if (sleepTryCount > 5) //wait for 5 seconds, then try initializing again
						{
							// Rebuilding closes every connection, including ones marked in use,
							// and resets the count to 0 so the pool can grow again.
							InitializePool();
							sleepTryCount = 0;
						}
						else
						{
							sleepTryCount++;
							Logger.Instance.WriteLog("Unable to obtain database connection from pool. Sleeping for 1 second and then trying again.  Attempt: " + sleepTryCount);

							PadLock.ReleaseWriterLock();
							Thread.Sleep(1000);
							PadLock.AcquireWriterLock(Timeout.Infinite);
						}
					}
					else if ((dbConn = AddConnectionToPool(connectionString, appRole)) != null)
						dbConn.InUse = true;
				}
			}
			while (dbConn == null);
			}
			finally
			{
				PadLock.ReleaseWriterLock();
			}

			return dbConn;
		}

        /// <summary>
        /// Release the connection so that it can be reused again.
        /// </summary>
        public void ReleaseConnection(int id)
        {
            // An unknown id is ignored. The connection stays open for reuse.
            PadLock.AcquireWriterLock(Timeout.Infinite);
            
                foreach (DbConnection dbConn in _pool)
				if (dbConn.PoolId == id)
				{
						dbConn.InUse = false;
					break;
				}

            PadLock.ReleaseWriterLock();
        }
		#endregion
		#region Data
        int _poolSize = 10;
		List<DbConnection> _pool = null;
		int _numConnectionsInPool;
		int _nextPoolId;

        public int PoolSize
        {
            get { return _poolSize; }
            set
            {
                if (value > 0)
                    _poolSize = value;
            }
        }

        static ConnectionPool _instance = new ConnectionPool();
        protected ReaderWriterLock _padLock = new ReaderWriterLock();
		#endregion
	}
}
