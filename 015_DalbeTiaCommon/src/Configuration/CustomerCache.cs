/*
 * Loads customer names and CRM URLs from sp_GetCustomerNames into the shared dictionary, keyed by
 * customer name, and returns them as CachedCustomer objects. Loading runs in the constructor and
 * again on each ReloadCache, under the writer lock. The old contents are cleared only after the
 * query has returned. A failed load is logged and leaves success false, and ReloadCache does not
 * pass that result on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using DalbeTia.Common.BaseObjects;
using DalbeTia.Common.Database;
using DalbeTia.Common.Log;

namespace DalbeTia.Common.Configuration
{
    public sealed class CustomerCache : InformationCache
    {
        #region Consts
        private const string GET_CUSTOMERS = "sp_GetCustomerNames";
        #endregion

        #region Ctor
        /// <summary>
        /// The only load at construction is ReloadCache's, from the database that connString names.
        /// </summary>
        public CustomerCache(string connString) : base(false)
        {
            // Assigned before the load, which reads it; passing false to the base keeps it from
            // loading with a null connection string.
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
                    dbop.CommandText = GET_CUSTOMERS;
                    dbop.CommandType = CommandType.StoredProcedure;

                    // When every retry fails this throws, so the cache keeps what it held and
                    // success stays false.
                    DataTable dt = dbop.ExecuteDataTable();

                    Cache.Clear();
                    
                    foreach (DataRow dr in dt.Rows)
                    {
                        // CustomerId stays 0, because the row supplies only the name and the URL.
                        CachedCustomer cachedcust = new CachedCustomer();
                        // A DBNull in CustomerName or CrmUrl throws at the cast, and the catch
                        // logs it with the cache already cleared and partly refilled.
                        cachedcust.CustomerName = (string)dr["CustomerName"];
                        cachedcust.CrmUrl = (string)dr["CrmUrl"];

                        // Keys compare case-sensitively, and a repeated name keeps its first row.
                        // The logged count is of rows, so two rows with one name log 2 but store
                        // one entry.
                        if (!Cache.ContainsKey(cachedcust.CustomerName))
                            Cache.Add(cachedcust.CustomerName, cachedcust);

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

        public List<CachedCustomer> GetList()
        {
            // Under the cache's lock; throws on any value that is not CachedCustomer.
            return GetList<CachedCustomer>();
        }
        #endregion

        #region Data
        private string _connString;
        #endregion
    }

    public class CachedCustomer
    {
        #region Props
        public int CustomerId { get; set; }
        public string CustomerName { get; set; }
        public string CrmUrl { get; set; }
        #endregion
        #region Ctor
        public CachedCustomer()
        {
            CustomerId = 0;
            CustomerName = string.Empty;
            CrmUrl = string.Empty;
        }
        public CachedCustomer(int customerId, string customerName, string crmUrl)
        {
            CustomerId = customerId;
            CustomerName = customerName;
            CrmUrl = crmUrl;
        }
        #endregion   
    }
}
