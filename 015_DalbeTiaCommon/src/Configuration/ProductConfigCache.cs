/*
 * Reads name/value pairs from sp_GetConfiguration once, in the constructor, and serves them by
 * name with case ignored. Names are upper-cased both when stored and when looked up, and both
 * steps run under the writer lock.
 */
using System;
using System.Data;
using DalbeTia.Common.BaseObjects;
using DalbeTia.Common.Database;
using DalbeTia.Common.Log;

namespace DalbeTia.Common.Configuration
{
    public sealed class ProductConfigCache : InformationCache
    {
        #region Consts
        private const string GET_CONFIGURATION = "sp_GetConfiguration";
        #endregion

        #region Ctor

        /// <summary>
        /// The only load is this one, from the database that connString names; this class has no
        /// reload method.
        /// </summary>
        public ProductConfigCache(string connString) : base(false)
        {
            // Must be set before LoadCache, which reads it; base(false) keeps the base constructor
            // from loading first.
            _connString = connString;
            LoadCache();
        }

        #endregion

        #region Methods
        protected override bool LoadCache()
        {
            bool success = false;

            PadLock.AcquireWriterLock(System.Threading.Timeout.Infinite);

            try
            {
                using (SqlServerDatabaseOperation dbop = new SqlServerDatabaseOperation(_connString, GlobalResource.Instance.ApplicationRole, string.Empty))
                {
                    dbop.CommandText = GET_CONFIGURATION;
                    dbop.CommandType = CommandType.StoredProcedure;

                    DataTable dt = dbop.ExecuteDataTable();

                    // update cache with server config values
                    string name, value;
                    foreach (DataRow dr in dt.Rows)
                    {
                        name = (string)dr["Name"];
                        value = (string)dr["Value"];

                        // Add throws on a name that repeats after upper-casing, such as "Mode" and
                        // "MODE", and the catch logs it while keeping the rows added before it. A
                        // DBNull in either column throws at the cast in the same way.
                        Cache.Add(name.ToUpper(), value);
                    }

                    success = true;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.WriteException(ex);
            }

            PadLock.ReleaseWriterLock();

            return success;
        }

        public string GetValue(string key)
        {
            PadLock.AcquireWriterLock(System.Threading.Timeout.Infinite);
            try
            {
                // A name that was never loaded makes the indexer throw KeyNotFoundException, and
                // the finally still lets go of the lock.
                return (string)Cache[key.ToUpper()];
            }
            finally
            {
                PadLock.ReleaseWriterLock();
            }
        }
        #endregion

        #region Data
        private string _connString;
        #endregion
    }
}
