/*
 * Routes credential, access-right, event and import requests to PACS plug-ins chosen by a PACS id.
 * It runs in one of two modes decided by IsMultiPACS from pacs.txt. In single mode the framework's
 * configured plug-in sits under the key "". In multi mode each enabled plug-in config is loaded
 * from a DLL found by scanning the application directory, and is keyed by its GUID. Every
 * operation resolves its plug-in through GetPlugin, which checks the license in multi mode and
 * reads the lazily built ConfiguredPlugins map. Building and disposal share initializeLock, and
 * Dispose nulls both plug-in sets, so a later access builds them again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Evsator.Application.Framework.Pacs;
using log4net;

namespace Evsator.Application.Framework
{

    public class PACSController : IPACSController, IDisposable
    {
        /// <summary>
        /// One logger is shared by all controller instances.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof (PACSController));

        /// <summary>
        /// Supplies the configuration, the serializer and both license controllers, each read at
        /// the time it is needed rather than cached.
        /// </summary>
        private readonly IApplicationFramework framework;
        /// <summary>
        /// Maps a plug-in InternalName to the DLL path it was loaded from; it is filled by
        /// InitializePluginList and is null until first needed.
        /// </summary>
        private Dictionary<string, string> _assemblyMapping;
        /// <summary>
        /// Maps a config GUID, or "" in single mode, to a plug-in instance. It is volatile because
        /// ConfiguredPlugins reads it outside the lock on its fast path.
        /// </summary>
        private volatile Dictionary<string, IPACSPlugin> _configuredPlugins;
        /// <summary>
        /// Holds one instance of each plug-in found by scanning the DLLs, sorted by DisplayName; it
        /// is separate from the configured instances.
        /// </summary>
        private List<IPACSPlugin> _allPlugins;
        /// <summary>
        /// Serializes the lazy building of both plug-in sets with Dispose.
        /// </summary>
        private readonly object initializeLock = new object();

        #region Construction

        /// <summary>
        /// Nothing is loaded here; plug-ins are discovered on first use of AssemblyMapping,
        /// AllPlugins or ConfiguredPlugins.
        /// </summary>
        public PACSController(IApplicationFramework framework)
        {
            this.framework = framework;
        }

        /// <summary>
        /// Disposes the configured instances and the scanned instances, then clears and nulls both
        /// sets and the assembly map.
        /// </summary>
        public void Dispose()
        {
            lock (initializeLock)
            {
                if (_configuredPlugins != null)
                {
                    foreach (IPACSPlugin plugin in _configuredPlugins.Values)
                    {
                        // The single-mode entry under "" can be null when the framework has no
                        // plug-in configured, so it is skipped.
                        if (plugin != null)
                        {
                            plugin.Dispose();
                        }
                    }
                    _configuredPlugins.Clear();
                    _configuredPlugins = null;
                }
                if (_allPlugins != null)
                {
                    foreach (IPACSPlugin plugin in _allPlugins)
                    {
                        plugin.Dispose();
                    }
                    _allPlugins.Clear();
                    _allPlugins = null;
                }
                _assemblyMapping = null;
            }
        }
        #endregion

        #region IPACSController

        /// <summary>
        /// <para>Register a particular credential with the PACS.</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to register the credential with.</param>
        /// <param name="credentials">The credentials to register.</param>
        public void Register(string pacsId, IRegistration credentials)
        {
            // An empty id is the single-mode key, where GetPluginDescription would only return "",
            // so the description lookup is skipped.
            if (pacsId != "")
            {
                log.DebugFormat("Registering card into {0}...", GetPluginDescription(pacsId));
            }
            GetPlugin(pacsId).Register(credentials);
        }

        /// <summary>
        /// <para>Deactivate a particular credential in PACS, but only if the PACS profile has
        /// indicated that the who driver has the right to update the badge</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to deactivate the credential in.</param>
        /// <param name="id"></param>
        public void DeactivateCredential(string pacsId, string id)
        {
            // A null or empty credential id does nothing at all: no plug-in lookup happens and
            // nothing is thrown.
            if (!string.IsNullOrEmpty(id))
            {
                if (pacsId != "" && log.IsDebugEnabled)
                {
                    log.DebugFormat("Deactivating card from {0}...", GetPluginDescription(pacsId));
                }
                // The plug-in is resolved before the badge check, so an unknown PACS id throws
                // even when badge updates are disabled for it.
                IPACSPlugin plugin = GetPlugin(pacsId);
                // This is true outside multi mode and for GUIDs that have no matching config, so
                // only an explicit false in a multi-PACS config blocks the direct call.
                if (UpdateBadgeStatus(pacsId))
                {
                    plugin.DeactivateCredential(id);
                }
                else
                {
                    // Allow the multipacsproxy to invoke the deactivate since it needs to sent a NotifyCardholder
                    if (plugin.InternalName == "multipacsproxy")
                    {
                        // The method is looked up by name on the plug-in's runtime type and
                        // invoked with the id as its single argument. If the type has no such
                        // public method, a plain Exception is thrown.
                        var method = plugin.GetType().GetMethod("DeactivateCredentialPACSServiceOnly");
                        if (method != null)
                        {
                            var param = new object[] { id };
                            method.Invoke(plugin, param);
                        }
                        else
                        {
                            throw new Exception("Could not invoke MultiPACS Proxy Plug-ins deactivate");
                        }
                    }
                    else
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.DebugFormat("Badge status update not enabled for {0}...", GetPluginDescription(pacsId));
                        }
                    }

                }
            }
        }

        /// <summary>
        /// <para>Activate a particular credential in PACS system, but only if the PACS profile has
        /// indicated that the who driver has the right to update the badge</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to activate the credential in.</param>
        /// <param name="id"></param>
        public void ActivateCredential(string pacsId, string id)
        {
            // Follows the same path as DeactivateCredential, calling the activate counterparts.
            if (!string.IsNullOrEmpty(id))
            {
                if (pacsId != "" && log.IsDebugEnabled)
                {
                    log.DebugFormat("Activating card from {0}...", GetPluginDescription(pacsId));
                }
                IPACSPlugin plugin = GetPlugin(pacsId);
                if (this.UpdateBadgeStatus(pacsId))
                {
                    plugin.ActivateCredential(id);
                }
                else
                {
                    // Allow the multipacsproxy to invoke the activate since it needs to sent a NotifyCardholder
                    if (plugin.InternalName == "multipacsproxy")
                    {
                        var method = plugin.GetType().GetMethod("ActivateCredentialPACSServiceOnly");
                        if (method != null)
                        {
                            var param = new object[] { id };
                            method.Invoke(plugin, param);
                        }
                        else
                        {
                            throw new Exception("Could not invoke MultiPACS Proxy Plug-ins activate");
                        }
                    }
                    else
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.DebugFormat("Badge status update not enabled for {0}...", GetPluginDescription(pacsId));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Unlike DeactivateCredential, this never consults UpdateBadgeStatus and always acts. The
        /// multipacsproxy plug-in is sent to its same-named method through reflection, and every
        /// other plug-in gets a plain DeactivateCredential.
        /// </summary>
        public void DeactivateCredentialPACSOnly(string pacsId, string id)
        {
            if (!string.IsNullOrEmpty(id))
            {
                if (pacsId != "")
                {
                    log.DebugFormat("Deactivating card from {0}...", GetPluginDescription(pacsId));
                }
                IPACSPlugin plugin = GetPlugin(pacsId);

                if (plugin.InternalName == "multipacsproxy")
                {
                    var method = plugin.GetType().GetMethod("DeactivateCredentialPACSOnly");
                    if (method != null)
                    {
                        var param = new object[] { id };
                        method.Invoke(plugin, param);
                    }
                    else
                    {
                        throw new Exception("Could not invoke MultiPACS Proxy Plug-ins deactivate");
                    }
                }
                else
                {
                    plugin.DeactivateCredential(id);
                }
            }
        }

        /// <summary>
        /// Mirrors DeactivateCredentialPACSOnly for activation, again without the UpdateBadgeStatus
        /// check.
        /// </summary>
        public void ActivateCredentialPACSOnly(string pacsId, string id)
        {
            if (!string.IsNullOrEmpty(id))
            {
                if (pacsId != "")
                {
                    log.DebugFormat("Activating card from {0}...", GetPluginDescription(pacsId));
                }
                IPACSPlugin plugin = GetPlugin(pacsId);
                if (plugin.InternalName == "multipacsproxy")
                {
                    var method = plugin.GetType().GetMethod("ActivateCredentialPACSOnly");
                    if (method != null)
                    {
                        var param = new object[] { id };
                        method.Invoke(plugin, param);
                    }
                    else
                    {
                        throw new Exception("Could not invoke MultiPACS Proxy Plug-ins activate");
                    }
                }
                else
                {
                    plugin.ActivateCredential(id);
                }
            }
        }

        /// <summary>
        /// <para>Add an access right to a particular credential.</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to add the access right to the credential in.</param>
        /// <param name="id">The card holder identifier - in PACS.</param>
        /// <param name="data">The credential data to add the access right to.</param>
        public void AddAccessRight(string pacsId, string id, IRegistration data)
        {
            // The card holder id and data are passed through to the plug-in unchanged and are not
            // checked here.
            if (pacsId != "")
            {
                log.DebugFormat("Adding access right to card in {0}...", GetPluginDescription(pacsId));
            }
            GetPlugin(pacsId).AddAccessRight(id, data);
        }

        /// <summary>
        /// <para>Remove an access right from a particular credential.</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to remove the access right from the credential in.</param>
        /// <param name="id">The card holder identifier - in PACS.</param>
        /// <param name="data">The credential data to remove the access right from.</param>
        public void RemoveAccessRight(string pacsId, string id, IRegistration data)
        {
            if (pacsId != "")
            {
                log.DebugFormat("Removing access right from card in {0}...", GetPluginDescription(pacsId));
            }
            GetPlugin(pacsId).RemoveAccessRight(id, data);
        }

        /// <summary>
        /// <para>Return a collection of card/access right status information.</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to get the card status from.</param>
        /// <param name="id">The card holder identifier - in PACS.</param>
        public PacsCardStatuses GetCardStatus(string pacsId, string id)
        {
            if (pacsId != "")
            {
                log.DebugFormat("Getting card status from {0}...", GetPluginDescription(pacsId));
            }
            return GetPlugin(pacsId).GetCardStatus(id);
        }

        /// <summary>
        /// <para>Send a PACS event to some external system.</para>
        /// </summary>
        /// <param name="pacsId">The id of the PACS to send the event to.</param>
        /// <param name="context">A collection of information providing details regarding the event.</param>
        public void SendEvent(string pacsId, ISendEventContext context)
        {
            // An event is sent only if its type is listed in the configured PacsEvents; the block
            // below can only narrow this further.
            bool isMatch = framework.Configuration.PacsEvents.Contains(context.PacsEvent);

            // Filter events that aren't enabled.
            String pacsEventDescription = context.PacsEventDescription.ToLower();
            // Log-message events that look like successes also need EventLogNotificationSucces to
            // be enabled, otherwise they are dropped.
            if (isMatch && context.PacsEvent == PACSEvents.EventLogMessage)
            {
                // Case-insensitive substring match on the lowered text, so "Access Granted" counts
                // as success here while "unsuccessful" does not.
                if ((pacsEventDescription.IndexOf("success") >= 0 && pacsEventDescription.IndexOf("unsuccess") < 0) || pacsEventDescription.IndexOf("granted") >= 0)
                {
                    if (!framework.Configuration.PacsEvents.Contains(PACSEvents.EventLogNotificationSucces))
                    {
                        isMatch = false;
                    }
                }
            }

            if (isMatch)
            {
                if (pacsId != "")
                {
                    log.DebugFormat("Sending event to {0}...", GetPluginDescription(pacsId));
                }
                // Only events that passed both filters reach a plug-in, so an unknown pacsId
                // throws only for enabled events.
                GetPlugin(pacsId).SendEvent(context);
            }
            else
            {
                log.DebugFormat("{0} PACS event is not enabled, ignoring...", context.PacsEvent);
            }
        }

        public void ImportAccessRights(string pacsId, ImportAccessRightCB importAccessRight)
        {
            // When the import flag is off, no plug-in is resolved, so an unknown pacsId does not
            // throw.
            if (framework.Configuration.EnablePacsAccessRightImport)
            {
                if (pacsId != "")
                {
                    log.DebugFormat("Importing access rights from {0}...", GetPluginDescription(pacsId));
                }
                GetPlugin(pacsId).ImportAccessRights(importAccessRight);
            }
            else
            {
                log.Debug("PACS access rights import is not enabled.");
            }
        }

        public void ImportCredentials(string pacsId, ImportCredentialCB importCredential, DateTime lastImport)
        {
            // In multi-PACS mode this returns before the EnablePacsDataImport flag is even read.
            if (IsMultiPACS)
            {
                log.InfoFormat("Import import is not supported in MPX.");
                return;
            }
            if (framework.Configuration.EnablePacsDataImport)
            {
                GetPlugin(pacsId).ImportCardholderCredentials(importCredential, lastImport);
            }
            else
            {
                log.Debug("PACS access rights import is not enabled.");
            }
        }

        /// <summary>
        /// Reads pacs.txt from the configuration directory on every access. A missing file, or one
        /// holding only whitespace, means multi mode, and any non-blank content means single mode.
        /// GetPlugin calls this on every operation.
        /// </summary>
        public bool IsMultiPACS
        {
            get
            {
                string multiPacsFile = Path.Combine(AppFramework.ConfigurationDirectory, "pacs.txt");
                if (!File.Exists(multiPacsFile)) 
                    return true;

                string contents = File.ReadAllText(multiPacsFile).Trim();
                return (contents == "");
            }
        }

        /// <summary>
        /// In single mode this is the configured plug-in's name. In multi mode it is the trimmed
        /// text of multipacs.txt, or "multipacs" when that file is absent.
        /// </summary>
        public string InternalName {
            get
            {
                if (!IsMultiPACS)
                    return framework.Configuration.PACSPlugin.InternalName;
                string multiPacsFile =
                    Path.Combine(AppFramework.ConfigurationDirectory, "multipacs.txt");
                if (!File.Exists(multiPacsFile)) return "multipacs";
                string name = File.ReadAllText(multiPacsFile).Trim();
                return name;
            }
        }

        /// <summary>
        /// Does a linear search of the configured plug-ins by GUID. It returns "" in single mode or
        /// when no config matches.
        /// </summary>
        public string GetPluginDescription(string id)
        {
            if (IsMultiPACS)
            {
                foreach (IPACSPluginConfig pluginConfig in framework.Configuration.PACSPlugins)
                {
                    if (pluginConfig.GUID == id)
                    {
                        return pluginConfig.Description;
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Defaults to true, both in single mode and for an id with no matching config, so badge
        /// updates are blocked only by a matching config that disables them.
        /// </summary>
        private bool UpdateBadgeStatus(string id)
        {
            if (IsMultiPACS)
            {
                foreach (IPACSPluginConfig pluginConfig in framework.Configuration.PACSPlugins)
                {
                    if (pluginConfig.GUID == id)
                    {
                        return pluginConfig.UpdateBadgeStatus;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Resolves a PACS id to its configured instance, throwing ApplicationException for an id
        /// with no entry, such as "" in multi mode or an unlisted GUID.
        /// </summary>
        private IPACSPlugin GetPlugin(string id)
        {
            if (IsMultiPACS)
            {
                // The license expiry is checked on each resolution, so operations start failing on
                // the expiry day without a restart.
                if (Expired)
                {
                    throw new ApplicationException("MultiPACS license is expired");
                }
            }
            // Every ConfiguredPlugins read copies the whole map, so this check and the lookup
            // below work on two separate copies.
            if (ConfiguredPlugins.ContainsKey(id))
            {
                return ConfiguredPlugins[id];
            }
            throw new ApplicationException(string.Format("The PACS identifier '{0}' could not be resolved to a PACS plug-in instance.", id));
        }

       #endregion

        #region Private Properties

        /// <summary>
        /// Building the map also builds _allPlugins, because InitializePluginList fills both fields
        /// together.
        /// </summary>
        private Dictionary<string, string> AssemblyMapping
        {
            get {
                if (_assemblyMapping == null) {
                    InitializePluginList();
                }
                return _assemblyMapping;
            }
        }

        /// <summary>
        /// Built lazily once and afterwards served as a copy, so callers cannot change the internal
        /// map. The null check is repeated inside the lock, and the map is published only once
        /// filled.
        /// </summary>
        public Dictionary<string, IPACSPlugin> ConfiguredPlugins
        {
            get
            {
                if (_configuredPlugins == null)
                {
                    lock (initializeLock)
                    {
                        if (_configuredPlugins == null)
                        {
                        // A local copy of the configured plug-in list is iterated, so the
                        // framework's own collection is not walked while plug-ins are being
                        // loaded.
                        List<IPACSPluginConfig> configured =
                            new List<IPACSPluginConfig>(framework.Configuration.PACSPlugins);
                        Dictionary<string, IPACSPlugin> built = new Dictionary<string, IPACSPlugin>();
                        if (IsMultiPACS)
                        {
                            // Counts enabled configs against the licensed number of PACSes.
                            // Disabled configs use no slot.
                            int count = 0;
                            foreach (IPACSPluginConfig pluginConfig in configured)
                            {
                                if (pluginConfig.Enabled)
                                {
                                    // Once the count passes the licence, loading stops for every
                                    // later config. With LicensedPacses = 2, the third enabled
                                    // config makes count 3 > 2, and it and all later configs are
                                    // skipped. Configs later skipped for a missing mapping or a
                                    // null load still use a slot.
                                    if (++count > framework.MpxLicenseController.LicensedPacses)
                                    {
                                        log.WarnFormat(
                                            "Number of licensed PACSes exceeded.");
                                        break;
                                    }
                                    // A config whose InternalName matches no scanned DLL is logged
                                    // and left out of the map, so its GUID later fails in
                                    // GetPlugin.
                                    if (!AssemblyMapping.ContainsKey(pluginConfig.InternalName))
                                    {
                                        log.ErrorFormat(
                                            "Could not find assembly mapping for {0}.",
                            pluginConfig.InternalName);
                                        continue;
                                    }
                                    IPACSPlugin plugin =
                                        DynamicLoader.Load<IPACSPlugin>(
                                            AssemblyMapping[pluginConfig.InternalName]);
                                    if (plugin != null)
                                    {
                                        // The serializer is built from this config's GUID and the
                                        // framework serializer, and the legacy conversion runs
                                        // before the stored settings are read.
                                        IConfigurationSerializer serializer =
                                            new ConfigurationSerializerWrapper(pluginConfig.GUID,
                                                framework.ConfigSerializer);
                                        framework.Configuration.ConvertLegacyPluginConfiguration(serializer, plugin);
                                        // Reads the settings under "Plugin.Config." plus the
                                        // loaded plug-in's InternalName, for example
                                        // "Plugin.Config.abc" for a plug-in named abc.
                                        IDictionary<string, object> deserialized =
            serializer.Get<IDictionary<string, object>>("Plugin.Config."+
                                        plugin.InternalName);
                                        Config.IConfigData configuration =
                                            plugin.ConfigurationMetaData.NewConfiguration();
                                        // With no stored values, the plug-in keeps the fresh
                                        // configuration from NewConfiguration unchanged.
                                        if (deserialized != null && deserialized.Count > 0)
                                        {
                                            foreach (KeyValuePair<string, object> item in deserialized)
                                            {
                                                configuration.Put(item.Key, item.Value);
                                            }
                                        }
                                        plugin.Configuration = configuration;
                                        // Configs with the same GUID overwrite one another here,
                                        // and the last one loaded wins.
                                        built[pluginConfig.GUID] = plugin;
                                        log.DebugFormat(
                                            "PACS plug-in: {0}, {1}, {2}, {3}",
                                            plugin.DisplayName, plugin.InternalName,
                                            pluginConfig.GUID, plugin.Configuration);
                                    }

                                }
                            }
                        }
                        else
                        {
                            // In single mode the map holds only the key "". The framework's
                            // plug-in may be null here, which the check below turns into an
                            // exception.
                            built[""] = framework.Configuration.PACSPlugin;
                        }
                        // The map is published only after it is fully filled, so threads taking
                        // the unlocked fast path never see a partial map.
                        _configuredPlugins = built;
                        }
                    }
                }
                // This runs on every read, outside the lock, so a single-mode setup with no
                // plug-in throws each time rather than once.
                if (_configuredPlugins.ContainsKey("") && _configuredPlugins[""] == null)
                {
                        throw new Exception("No PACS defined");
                }

                return new Dictionary<string, IPACSPlugin>(_configuredPlugins);
            }
        }

        /// <summary>
        /// Loads every top-level DLL in the application directory as a possible plug-in. It
        /// rebuilds both _allPlugins and _assemblyMapping from scratch under the shared lock.
        /// </summary>
        private void InitializePluginList()
        {
            lock (initializeLock)
            {
                _allPlugins = new List<IPACSPlugin>();
                _assemblyMapping = new Dictionary<string, string>();
                string[] files = Directory.GetFiles(AppFramework.ApplicationDirectory, "*.dll");
                foreach (string file in files)
                {
                    try
                    {
                        IPACSPlugin plugin = DynamicLoader.Load<IPACSPlugin>(file);
                        // A null result means the DLL held no plug-in, and it is skipped.
                        if (plugin != null)
                        {
                            _allPlugins.Add(plugin);
                            // When two DLLs report the same InternalName, the later file wins the
                            // mapping, but both instances stay in _allPlugins.
                            _assemblyMapping[plugin.InternalName] = file;
                        }
                    }
                    catch (BadImageFormatException)
                    {
                        // This can occur when finding dlls that aren't intended to be PACS plugins.
                        // i.e. if the dll is for 32-bits and the process is running under 64-bits.
                        // An example of this is "System.Data.SQLite.dll".
                    }
                    catch (Exception e)
                    {
                        // A failing DLL is logged and skipped, so one bad file does not stop the
                        // scan.
                        log.ErrorFormat("Couldn't load assembly {0}: {1}", file, e.Message);
                    }
                }
                // Ordinal comparison orders display names by character code, so case and culture
                // rules do not apply.
                _allPlugins.Sort(delegate(IPACSPlugin first, IPACSPlugin second)
                {
                    return String.CompareOrdinal(first.DisplayName, second.DisplayName);
                });
            }
        }

        /// <summary>
        /// Returns the internal list itself rather than a copy, so callers see the same sorted
        /// instances that Dispose later disposes.
        /// </summary>
        public List<IPACSPlugin> AllPlugins
        {
            get
            {
                if (_allPlugins == null)
                {
                    InitializePluginList();
                }
                return _allPlugins;
            }
        }

        /// <summary>
        /// The license counts as expired on its expiry date: an expiration date equal to today
        /// gives true and logs a warning each time this is read.
        /// </summary>
        private bool Expired
        {
            get
            {
                if (framework.LicenseController.ExpirationDate <= DateTime.Today)
                {
                    log.WarnFormat("License is expired");
                    return true;
                }
                return false;
            }
        }

        #endregion

    }
}
