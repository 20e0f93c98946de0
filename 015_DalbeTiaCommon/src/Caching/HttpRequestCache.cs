/*
 * Tracks, per upper-cased key, when a request was last seen, how many attempts failed and some
 * cached HTML, stored as HttpRequestInfo values in the shared InformationCache dictionary.
 * GetValue creates a fresh entry on first use. Because the struct comes back as a copy, a change
 * only takes effect once it is passed to SetValue.
 */
using System;
using System.Threading;
using DalbeTia.Common.BaseObjects;
using DalbeTia.Common.Log;

namespace DalbeTia.Common.Caching
{
    public sealed class HttpRequestCache : InformationCache
    {
        #region Methods
        public HttpRequestInfo GetValue(string key)
        {
            // Upper-casing makes "Abc" and "ABC" one entry, and SetValue does the same.
            string searchKey = key.ToUpper();

            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                // ReplaceValue takes the writer lock again on this same thread, which
                // ReaderWriterLock allows.
                if (!Cache.ContainsKey(searchKey))
                    ReplaceValue(searchKey, new HttpRequestInfo(DateTime.Now, 0, string.Empty));

                return (HttpRequestInfo)Cache[searchKey];
            }
            finally
            {
                PadLock.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Nothing is preloaded; entries appear only through GetValue and SetValue.
        /// </summary>
        protected override bool LoadCache()
        {
            return true;
        }

        public void SetValue(string key, HttpRequestInfo value)
        {
            //lock the collection while updating a single value
            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                Cache[key.ToUpper()] = value;
            }
            catch (Exception ex)
            {
                Logger.Instance.WriteException(ex);
            }
            PadLock.ReleaseWriterLock();
        }
        #endregion
     }

    public struct HttpRequestInfo
    {
        public DateTime LastRequest;
        public int NumFailedAttempts;
        public string CachedHtml;

        public HttpRequestInfo(DateTime lastRequest, int numFailedAttempts, string cachedHtml)
        {
            LastRequest = lastRequest;
            NumFailedAttempts = numFailedAttempts;
            CachedHtml = cachedHtml;
        }
    }
}
