/*
 * Loads every user row from the sp_FetchUser procedure into the shared dictionary, keyed by
 * HostUserId as a string, and hands the entries out as CachedUserInformation objects. The
 * constructor stores the connection string and loads at once. ReloadCache repeats the load but
 * drops the success flag that LoadCache returns, so a failed reload shows only in the log.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using DalbeTia.Common.BaseObjects;
using DalbeTia.Common.Database;
using DalbeTia.Common.Log;

namespace DalbeTia.Common.Caching
{
    public sealed class UserCache : InformationCache
    {
        #region Consts
        private const string GET_USERS = "sp_FetchUser";
        #endregion

        #region Ctor
        /// <summary>
        /// The only load at construction is ReloadCache's, from the database that connString names.
        /// </summary>
        public UserCache(string connString) : base(false)
        {
            // Set before loading because LoadCache reads it; base(false) keeps the base
            // constructor from loading while it is still null.
            _connString = connString;
            ReloadCache();            
        }
        #endregion

        #region Methods
        public void ReloadCache()
        {
            LoadCache();
        }

        protected override bool LoadCache()
        {
            bool success = false;

            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {

                using (SqlServerDatabaseOperation dbop = new SqlServerDatabaseOperation(_connString, GlobalResource.Instance.ApplicationRole, string.Empty))
                {
                    dbop.CommandText = GET_USERS;
                    dbop.CommandType = CommandType.StoredProcedure;

                    // When every retry fails this throws, so the cache keeps what it held and
                    // success stays false.
                    DataTable dt = dbop.ExecuteDataTable();

                    //clear the users
                    Cache.Clear();

                    //populate all users into the dictionary keyed based on hostUserId.
                    CachedUserInformation userInfo;
                    // Each row needs FirstName, LastName and HostUserId of matching types. A
                    // DBNull or a repeated HostUserId throws, the catch logs it, success stays
                    // false, and the rows already added remain.
                    foreach (DataRow dr in dt.Rows)
                    {
                        userInfo = new CachedUserInformation();
                        userInfo.FirstName = (string)dr["FirstName"];
                        userInfo.LastName  = (string)dr["LastName"];
                        userInfo.UserId    = (int)dr["HostUserId"];

                        // The key is the decimal text of the id, so user 42 is stored under "42".
                        Cache.Add(userInfo.UserId.ToString(), userInfo);
                    }

                    success = true;

                    Logger.Instance.WriteLog("Customer cache=" + dt.Rows.Count);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.WriteException(ex);
            }

            PadLock.ReleaseWriterLock();
            return success;
        }

        public List<CachedUserInformation> GetList()
        {
            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                // OfType skips values of other types instead of throwing as the base GetList<T>
                // would.
                return Cache.Values.OfType<CachedUserInformation>().ToList();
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

    public class CachedUserInformation
    {
        public string LastName { get; set; }
        public string FirstName { get; set; }
        public int UserId { get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
