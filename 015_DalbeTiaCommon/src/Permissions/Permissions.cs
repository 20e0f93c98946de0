using System;
using System.Collections.Generic;
using System.Threading;

namespace DalbeTia.Common.Permissions
{
    /// <summary>
    /// Permission lookups with an optional in-memory cache. Cached entries stay until
    /// RemoveOperatorCache drops that operator's keys.
    /// </summary>
    public class Permission
    {
        protected readonly ReaderWriterLock _padLock = new ReaderWriterLock();
        private static Permission _instance;
        protected Dictionary<string, object> _SecuredComponentCache = null;

        public bool EnableLazyCache { get; set; }

        public static Permission Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new Permission();
                    // The cache is off until a caller sets EnableLazyCache to true.
                    _instance.EnableLazyCache = false;
                }

                return _instance;
            }
        }

        /// <summary>
        /// Creates the dictionary on first use under the writer lock. The lock is released before
        /// the dictionary is returned, so changes to it take _padLock again.
        /// </summary>
        protected Dictionary<string, object> Cache
        {
            get
            {
                this._padLock.AcquireWriterLock(Timeout.Infinite); //get lock to check/add another user/datetime user group
                if (this._SecuredComponentCache == null)
                    this._SecuredComponentCache = new Dictionary<string, object>();
                this._padLock.ReleaseWriterLock(); //free lock               

                return this._SecuredComponentCache;
            }
        }

        private object GetCached(string key)
        {
            Dictionary<string, object> cache = this.Cache;
            object value = null;
            this._padLock.AcquireReaderLock(Timeout.Infinite);
            try { cache.TryGetValue(key, out value); }
            finally { this._padLock.ReleaseReaderLock(); }
            return value;
        }

        /// <summary>
        /// Gets the list of secured component permissions.  Checks if in the cache by operatorId and SecuredComponentId and returns that instead of hitting database
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="securedcomponentid"></param>
        /// <returns></returns>
        private SecuredComponent GetCachableSecuredComponentPermissions(int operatorId, int securedComponentId)
        {
            SecuredComponent secComp = null;

            try
            {
                // The key is "operator!component"; operator 5 and component 12 give "5!12".
                string key = string.Format("{0}!{1}", operatorId.ToString(), securedComponentId.ToString());
                object cached = this.EnableLazyCache ? this.GetCached(key) : null;
                if (cached != null) //check the cache if enabled and cache exists
                {
                    secComp = (SecuredComponent)cached;
                }
                else
                {
                    // A null DAO result is not cached, so the next call queries the database
                    // again.
                    secComp = PermissionsDAO.GetSecuredComponentPermissions(operatorId, securedComponentId); //grab from database
                    if (this.EnableLazyCache && secComp != null)
                    {
                        this._padLock.AcquireWriterLock(Timeout.Infinite); //get lock to check/add another user/datetime user group
                        secComp.CacheDate = DateTime.Now;
                        this.Cache[key] = secComp;
                        this._padLock.ReleaseWriterLock(); //free lock  
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed. The caller then gets whatever secComp held,
                // null if the DAO call failed.
                Common.Log.Logger.Instance.WriteException(ex);
            }

            return secComp;
        }


        /// <summary>
        /// Returns if permissions
        /// </summary>
        /// <param name="operatorId"></param>
        /// <param name="objType"></param>
        /// <param name="identity"></param>
        /// <returns></returns>
        private bool CachablePermissionGranted(int operatorId, ObjectTypes objType, int identity)
        {
            PermissionGrantedObject perm = new PermissionGrantedObject();

            try
            {
                // The key is "operator!type#identity"; operator 5, object type value 3 and
                // identity 42 give "5!3#42".
                string key = string.Format("{0}!{1}#{2}", operatorId.ToString(), ((int)objType).ToString(), identity.ToString());
                object cached = this.EnableLazyCache ? this.GetCached(key) : null;
                if (cached != null) //check the cache if enabled and cache exists
                {
                    perm = (PermissionGrantedObject)cached;
                }
                else
                {
                    // Both true and false results are cached when caching is on, so a denial is
                    // remembered as well.
                    perm.Granted = PermissionsDAO.GetPermission(operatorId, objType, identity); //grab from database
                    if (this.EnableLazyCache && perm != null)
                    {
                        this._padLock.AcquireWriterLock(Timeout.Infinite); //get lock to check/add another user/datetime user group
                        perm.CacheDate = DateTime.Now;
                        this.Cache[key] = perm;
                        this._padLock.ReleaseWriterLock(); //free lock  
                    }
                }

            }
            catch (Exception ex)
            {
                // After a failure Granted keeps its default of false, so the check denies.
                Common.Log.Logger.Instance.WriteException(ex);
            }

            return perm.Granted;
        }


        /// <summary>
        /// Gets the component subitem permission.  Either pulls from the cache or hits the DAO layer
        /// </summary>
        /// <param name="operatorId"></param>
        /// <param name="subItemId"></param>
        /// <returns></returns>
        private bool CachableComponentSubitemPermission(int operatorId, SubPermissions subItemId)
        {
            SubItemPermission subItemPermission = new SubItemPermission();

            try
            {
                // The key uses the enum's ToString: the member name, or the number when the value
                // is not a named member. Operator 5 gives "5!@" followed by that text.
                string key = string.Format("{0}!@{1}", operatorId.ToString(), subItemId.ToString());
                object cached = this.EnableLazyCache ? this.GetCached(key) : null;
                if (cached != null) //check the cache if enabled and cache exists
                {
                    subItemPermission = (SubItemPermission)cached;
                }
                else
                {
                    subItemPermission.Permissioned = PermissionsDAO.GetComponentSubitemPermission(operatorId, subItemId); //grab from database
                    if (this.EnableLazyCache && subItemPermission != null)
                    {
                        this._padLock.AcquireWriterLock(Timeout.Infinite); //get lock to check/add another user/datetime user group
                        subItemPermission.CacheDate = DateTime.Now;
                        this.Cache[key] = subItemPermission;
                        this._padLock.ReleaseWriterLock(); //free lock  
                    }
                }

            }
            catch (Exception ex)
            {
                Common.Log.Logger.Instance.WriteException(ex);
            }

            // After a failure Permissioned keeps its default of false, so the check denies.
            return subItemPermission.Permissioned;
        }

        /// <summary>
        /// Removes every key that starts with "operatorId!", which covers all three key shapes. For
        /// operator 5 the prefix "5!" matches "5!12" but not "51!12", because the '!' ends the
        /// operator part.
        /// </summary>
        public void RemoveOperatorCache(int operatorId)
        {
            List<string> keysToRemove = new List<string>();
            string compKey = operatorId.ToString() + '!';

            //get all lock to iterate thru keys and build list of keys to remove
            this._padLock.AcquireWriterLock(Timeout.Infinite);
            // Keys are collected first and removed afterwards, because a Dictionary cannot be
            // changed while it is being enumerated.
            foreach (string key in this.Cache.Keys)
            {
                if(key.StartsWith(compKey))
                    keysToRemove.Add(key);
            }

            foreach (string key in keysToRemove)
            {
                this.Cache.Remove(key);
            }
            this._padLock.ReleaseWriterLock();
        }


        #region standard methods
        /// <summary>
        /// Determines if the operator and object type with a specific identity is granted
        /// </summary>
        /// <param name="objType"></param>
        /// <param name="identity"></param>
        /// <param name="operatorid"></param>
        /// <returns></returns>
        public bool PermissionGranted(ObjectTypes objType, int identity, int operatorid)
        {
            return this.CachablePermissionGranted(operatorid, objType, identity);
        }

        /// <summary>
        /// Determines if the operator taken from the globalresource object and object type with a specific identity is granted
        /// </summary>
        /// <param name="objType"></param>
        /// <param name="identity"></param>
        /// <returns></returns>
        public bool PermissionGranted(ObjectTypes objType, int identity)
        {
            // The operator comes from GlobalResource.Instance.OperatorID.
            return this.CachablePermissionGranted(GlobalResource.Instance.OperatorID, objType, identity);
        }

        /// <summary>
        /// Gets the secured component
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="securedcomponentid"></param>
        /// <returns></returns>
        public SecuredComponent GetSecuredComponentPermissions(int operatorid, int securedcomponentid)
        {
            return this.GetCachableSecuredComponentPermissions(operatorid, securedcomponentid);
        }

        /// <summary>
        /// Gets the secured component
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="eSecuredComponent"></param>
        /// <returns></returns>
        public SecuredComponent GetSecuredComponentPermissions(int operatorid, DalbeTia.Common.SecuredComponents eSecuredComponent)
        {
            return this.GetCachableSecuredComponentPermissions(operatorid, (int)eSecuredComponent);
        }

        /// <summary>
        /// Gets the secured component. Uses the taken operatorid from the globalresource object
        /// </summary>
        /// <param name="eSecuredComponent"></param>
        /// <returns></returns>
        public SecuredComponent GetSecuredComponentPermissions(DalbeTia.Common.SecuredComponents eSecuredComponent)
        {
            return this.GetCachableSecuredComponentPermissions(GlobalResource.Instance.OperatorID, (int)eSecuredComponent);
        }

        /// <summary>
        /// Gets the sub items access this time, by tab name
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="securedcomponentid"></param>
        /// <param name="TabName"></param>
        /// <returns></returns>
        public bool GetSubItemPermission(int operatorid, int securedcomponentid, string TabName)
        {
            // The tab-name lookup always goes to the DAO and is never cached.
            return PermissionsDAO.GetComponentSubitemPermission(operatorid, (SubPermissions)securedcomponentid, TabName);
        }

        /// <summary>
        /// Gets the sub item, by subitem id
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="subitemid"></param>
        /// <returns></returns>
        public bool GetSubItemPermission(int operatorid, int subitemid)
        {
            // caching
            return this.CachableComponentSubitemPermission(operatorid, (SubPermissions)subitemid);
        }

        /// <summary>
        /// Gets the sub item, by SubPermissions
        /// </summary>
        /// <param name="operatorid"></param>
        /// <param name="eSubItem"></param>
        /// <returns></returns>
        public bool GetSubItemPermission(int operatorid, SubPermissions eSubItem)
        {
            return this.CachableComponentSubitemPermission(operatorid, eSubItem);
        }

        /// <summary>
        /// Gets the sub item, by SubPermissions. Uses taken operatorid from global resource object
        /// </summary>
        /// <param name="eSubItem"></param>
        /// <returns></returns>
        public bool GetSubItemPermission(SubPermissions eSubItem)
        {
            return this.CachableComponentSubitemPermission(GlobalResource.Instance.OperatorID, eSubItem);
        }



        private string GetKey(int operatorid, int securedcomponentid)
        {
            return operatorid.ToString() + "." + securedcomponentid.ToString();
        }
        #endregion standard methods
    }

    public class PermissionGrantedObject
    {
        public bool Granted { get; set; }
        public DateTime CacheDate { get; set; }
    }

    public class SubItemPermission
    {
        public bool Permissioned { get; set; }
        public DateTime CacheDate { get; set; }
    }

    /// <summary>
    /// Holds the add, delete, view and save flags for one operator on one secured component.
    /// CacheDate is set only when the object is stored in the cache.
    /// </summary>
    public class SecuredComponent
    {
        private int OperatorId { get; set; }
        private int SecuredComponentId { get; set; }

        public bool CanAddNew { get; set; }
        public bool CanDelete { get; set; }
        public bool CanView { get; set; }
        public bool CanSave { get; set; }
        public DateTime CacheDate { get; set; }

        public SecuredComponent(int OperatorId, int SecuredComponentId, bool CanAddNew, bool CanDelete, bool CanView, bool CanSave)
        {
            this.OperatorId = OperatorId;
            this.SecuredComponentId = SecuredComponentId;
            this.CanAddNew = CanAddNew;
            this.CanDelete = CanDelete;
            this.CanView = CanView;
            this.CanSave = CanSave;
        }

        public SecuredComponent() { }

        public SecuredComponent(int OperatorId, int Workstationid, int SecuredComponentId)
        {
            this.OperatorId = OperatorId;
            this.SecuredComponentId = SecuredComponentId;

            SecuredComponent secComp = new SecuredComponent();
            // Reads through the DAO directly, not through the Permission cache, and copies the
            // four flags from the result.
            secComp = PermissionsDAO.GetSecuredComponentPermissions(OperatorId, SecuredComponentId);
            if (secComp == null) return;
            this.CanAddNew = secComp.CanAddNew;
            this.CanDelete = secComp.CanDelete;
            this.CanView = secComp.CanView;
            this.CanSave = secComp.CanSave;
        }
    }
}
