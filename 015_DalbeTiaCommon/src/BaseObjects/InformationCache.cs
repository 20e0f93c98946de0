/*
 * Keeps a string-keyed dictionary of objects behind one ReaderWriterLock, and derived classes fill
 * it through LoadCache. Every access takes the writer lock, so readers also exclude each other.
 * ReaderWriterLock lets a thread that already holds the writer lock take it again, so locked
 * methods can still read Cache, which locks once more, and can call ReplaceValue. The
 * parameterless constructor runs LoadCache before any derived constructor body, so derived classes
 * that need their own fields set first pass false and load later.
 */
using System.Collections.Generic;
using System.Threading;

namespace DalbeTia.Common.BaseObjects
{
    public abstract class InformationCache
    {
        #region Ctor
        public InformationCache()
        {
            LoadCache();
        }

        public InformationCache(bool loadCache)
        {
            if (loadCache)
                LoadCache();
        }
        #endregion

        #region Methods
        protected abstract bool LoadCache();
        #endregion

        #region Properties
        /// <summary>
        /// The dictionary is created on first access under the lock, but a caller that uses the
        /// returned dictionary outside PadLock gets no locking from this getter.
        /// </summary>
        protected Dictionary<string, object> Cache
        {
            get
            {
                PadLock.AcquireWriterLock(Timeout.Infinite);

                //create if needed
                if (_configHash == null)
                    _configHash = new Dictionary<string, object>();

                PadLock.ReleaseWriterLock();

                return _configHash;
            }
        }

        protected ReaderWriterLock PadLock
        {
            get { return _padLock; }
        }

        #endregion

        /// <summary>
        /// Adds a missing key or overwrites an existing one, so repeated calls with one key keep
        /// the last value.
        /// </summary>
        public void ReplaceValue(string key, object value)
        {
            PadLock.AcquireWriterLock(Timeout.Infinite);

            if (!Cache.ContainsKey(key))
                Cache.Add(key, value);
            else
                Cache[key] = value;

            PadLock.ReleaseWriterLock();
        }

        /// <summary>
        /// The foreach casts each value to T, so a value of another type throws
        /// InvalidCastException, and the finally still lets go of the lock.
        /// </summary>
        public List<T> GetList<T>()
        {
            List<T> list = new List<T>();
            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                foreach (T obj in Cache.Values)
                    list.Add(obj);
            }
            finally
            {
                PadLock.ReleaseWriterLock();
            }

            return list;
        }

        /// <summary>
        /// Returns false when the key was absent.
        /// </summary>
        public bool DeleteVal(string key)
        {
            bool success = false;

            PadLock.AcquireWriterLock(Timeout.Infinite);
                if (Cache.ContainsKey(key))
                {
                    Cache.Remove(key);
                    success = true;
                }
            PadLock.ReleaseWriterLock();

            return success;
        }

        /// <summary>
        /// A missing key gives null, which callers cannot tell apart from a stored null.
        /// </summary>
        protected object GetVal(string key)
        {
            PadLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                if (!Cache.ContainsKey(key))
                    return null;

                return Cache[key];
            }
            finally
            {
                PadLock.ReleaseWriterLock();
            }
        }

        #region Data
        protected Dictionary<string, object> _configHash;
        protected ReaderWriterLock _padLock = new ReaderWriterLock();
        #endregion
    }
}
