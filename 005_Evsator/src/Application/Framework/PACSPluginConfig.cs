/*
 * Holds one PACS plug-in entry that cannot be changed after construction, and equates entries by
 * GUID alone so that they can be compared and used as hash keys. The parameterless constructor
 * leaves UpdateBadgeStatus true and the other fields false or null.
 */
namespace Evsator.Application.Framework
{
    public class PACSPluginConfig : IPACSPluginConfig
    {
        private readonly bool _enabled;
        private readonly string _description;
        private readonly string _guid;
        private readonly string _internalName;
        private readonly string _templateFile;
        /// <summary>
        /// This default of true survives only when the parameterless constructor is used; the full
        /// constructor always overwrites it.
        /// </summary>
        private readonly bool _updateBadgeStatus = true;
        
        public PACSPluginConfig()
        {
        }

        public PACSPluginConfig(bool enabled, string description, string guid, string internalName, string templateFile, bool updateBadgeStatus)
        {
            _enabled = enabled;
            _description = description;
            _guid = guid;
            _internalName = internalName;
            _templateFile = templateFile;
            _updateBadgeStatus = updateBadgeStatus;
        }

        public bool Enabled
        {
            get { return _enabled; }
        }

        public string Description
        {
            get { return _description; }
        }

        public string GUID
        {
            get { return _guid; }
        }

        public string InternalName
        {
            get { return _internalName; }
        }

        public string TemplateFile
        {
            get { return _templateFile; }
        }

        public bool UpdateBadgeStatus
        {
            get { return _updateBadgeStatus; }
        }

        #region Equality Members

        /// <summary>
        /// Only the GUID is compared: two configs with different descriptions or names but the same
        /// GUID are equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            IPACSPluginConfig pluginConfig = obj as IPACSPluginConfig;
            return (pluginConfig != null) &&
                   object.Equals(GUID, pluginConfig.GUID);
        }

        public override int GetHashCode()
        {
            // A null GUID hashes as "", so equal configs, including two with null GUIDs, always
            // get the same hash.
            return ~(1101 * (GUID ?? "").GetHashCode());
        }

        #endregion
    }
}
