/*
 * Holds the workstation's persisted settings and the runtime objects built from them: hardware
 * devices, blacklist plug-ins and the single PACS plug-in. The whole object is written through the
 * framework's config serializer under "ApplicationConfiguration". Fields marked NotSerialized hold
 * live handles that are rebuilt at run time, such as loaded devices, plug-ins and discovery
 * caches. Devices and plug-ins are loaded by assembly path through DynamicLoader when a Set...
 * method or a lazy getter runs. Most members that touch storage or controllers go through the
 * IApplicationFramework, which must be supplied before Save, Get, Set, Remove, ResetDevices,
 * Dispose or LogConfigSettings are called. Changes to assurance profiles and panel settings stamp
 * panels with the current time so that modified panels can be identified later.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;


using CompactFormatter.Attributes;


using Evsator.Application.Framework.DoorControl;
using Evsator.Commons.SmartCards;
using Evsator.Identity;



namespace Evsator.Application.Framework
{
	/// <summary>
	/// Serves as the settings store (IApplicationConfiguration), as a pass-through to the
	/// framework's serializer (IConfigurationSerializer), and as the owner of the device and
	/// plug-in handles it releases in Dispose.
	/// </summary>
	[Obfuscation]
	internal class ApplicationConfiguration : IApplicationConfiguration, IConfigurationSerializer, IDisposable
	{
		/// <summary>
		/// A single logger shared by all instances; it is static and NotSerialized, so it never
		/// becomes part of the persisted configuration.
		/// </summary>
		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ApplicationConfiguration));

		/// <summary>
		/// Starts at the verification controller's DefaultMatchThreshold and is written to the
		/// debug log by LogConfigSettings.
		/// </summary>
		public float FingerprintMatchThreshold
		{
			get
			{
				return _FingerprintMatchThreshold;
			}
			set
			{
				_FingerprintMatchThreshold = value;
			}
		}

		/// <summary>
		/// Defaults to a new DefaultCardOptions, so a configuration that has never been saved still
		/// returns a non-null value.
		/// </summary>
		public ICardOptions CardOptions
		{
			get
			{
				return _CardOptions;
			}
			set
			{
				_CardOptions = value;
			}
		}

		/// <summary>
		/// The owning framework supplies ConfigSerializer, PACSController, LicenseController and
		/// VerificationController. It stays null after the parameterless constructor until the
		/// ApplicationFramework setter runs.
		/// </summary>
		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private IApplicationFramework _applicationFramework;
		/// <summary>
		/// The operator identity (id, name and role below) belongs to the current session and is
		/// left out of the saved configuration.
		/// </summary>
		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private string _userId = string.Empty;
		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private string _userName = string.Empty;

		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private UserRole _userRole;

		// PACS settings
		private string _serverUrl = "localhost";
		/// <summary>
		/// The MPX server port also defaults to 10100.
		/// </summary>
		private int	_serverPort = 10100;
		private bool _useSsl = true;
		/// <summary>
		/// Built from the application directory when the object is constructed. The SDK and
		/// ID-publish certificates below default to the same file.
		/// </summary>
		private string _sslCertificate = Path.Combine(AppFramework.ApplicationDirectory,
											Path.Combine("keys", "PACSService.pfx"));
		private string _sslPassword = "";
		private bool _useFascNAsFederalPivICardID = false;
		
		private bool _autoAddClients = false;
		private bool _checkBlacklistsRegistration = false;
		private bool _enableMpxServer = false;
		private string _mpxServerUrl = "";
		private int _mpxServerPort = 10100;
		private string _dataStorageProvider = "FirebirdSql.Data.FirebirdClient"; // Default data storage type for credential system
		/// <summary>
		/// The default database is a file under the application's "db" folder, with connection
		/// pooling turned off.
		/// </summary>
		private string _connectionString = String.Format("Database={0};ServerType=1;Pooling=false;",
											Path.Combine(AppFramework.ApplicationDirectory,
											Path.Combine("db", "certificates.fdb")));
		private string _reportsConnectionString = "";
		private bool _encryptCredentialDb = false;

		/// <summary>
		/// This instance is replaced by the DoorControlOptions setter and is read by
		/// LogConfigSettings.
		/// </summary>
		private IDoorControlOptions doorControlOptions = new SimpleDoorControlOptions();

		private bool _storeBiometrics = true;
		private bool _captureFingerprintImage = false;
		private bool _verifyFingerprintImage = false;
		private bool _certificateHandling = false;
		private bool _optionalCerts = false;
		private bool _usePin = true;
		private int _twicMode = 1; // TSA
		private bool _promptForRegistration = true;
		
		private bool _LimitFingerprintMatchRetries = false;
		private int _FingerprintMatchRetries = 4;
		private bool _certManagerRunOnSchedule = true;
		private int _certManagerInterval = 4;
		/// <summary>
		/// Starts empty; the CertManagerRunTimes setter replaces the list rather than filling it.
		/// </summary>
		private IList<DateTime> _certManagerRunTimes = new List<DateTime>();
		private string _certManagerParams;
		private bool _certManagerAutoSchedule = false;
		private bool _suspendBadgeInPacs = false;
		private bool _enableGracePeriod = true;
        private int _gracePeriodLength = 72;
        private bool _dataImportAutoSchedule = false;
        private int _dataImportRunFrequency = 30;
        private FrequencyUnits _dataImportRunFrequencyUnits = FrequencyUnits.Minutes;
        private bool _enablePacsDataImport = false;
        private bool _enablePacsCardStatusImport = true;
        private bool _enablePacsAccessRightImport = false;
        private bool _readPivCert = false;

        private OnlineMode _onlineMode = OnlineMode.Auto;
        private bool _sendAuditRecordToServer = false;
        private bool _lookupPersonData = false;
		private bool _requirePersonData = false;
		private bool _syncOnStartup = false;
		private IUserTitle _userTitle;

		private string _dataDirectory = "";
		private DateTime _lastSync = new DateTime(1970, 1, 1);
		private string _templateFilename = Path.Combine(AppFramework.ApplicationDirectory,
													Path.Combine("templates", "template.xml"));
        private bool _enableSdk = false;
        private int _sdkPort = 8989;
        private bool _sdkUseSsl = true;
        private string _sdkSslCertificate = Path.Combine(AppFramework.ApplicationDirectory,
                                            Path.Combine("keys", "PACSService.pfx"));
        private string _sdkSslPassword = "";
        private bool _sdkRequireClientCert = true;
        private readonly IList<ISdkClient> _sdkClients = new List<ISdkClient>();

        private bool _enableBinarySdk = false;
        private int _binarySdkPort = 11000;

        private bool _enableJavelin = true;
        private int _javelinPort = 10200;
        
        private bool _enablePamApi = true;
        private int _pamApiPort = 4242;

        private bool _sdkForceBlacklistCheck = false;

        private bool _enableIdPublish = true;
        private int _idPublishPort = 8989;
        private bool _idPublishUseSsl = true;
        private bool _idPublishRequireClientCert = true;
        private string _idPublishSslCertificate = Path.Combine(AppFramework.ApplicationDirectory,
                                            Path.Combine("keys", "PACSService.pfx"));
        private string _idPublishSslPassword = "";
        private readonly List<ISdkClient> _idPublishClients = new List<ISdkClient>();

        private bool _enableEmailAlerts = false;
        private string _smtpServer = "";
        private string _recipients = "";
        private string _fromAddress = "";
        private bool _emailInBatch = true;

        private bool _runBlacklistUpdater = true;
        private int _blacklistUpdaterInterval = 24;

		/// <summary>
		/// The persisted plug-in choices. SetBlacklistPlugins turns them into live instances in
		/// _blacklistPlugins, and ConfiguredBlacklistPlugins filters them down to the loadable
		/// ones.
		/// </summary>
		private ICollection<IBlacklistPluginConfiguration> _configuredBlacklistPlugins = new List<IBlacklistPluginConfiguration>();

		/// <summary>
		/// One static list shared by every instance. The static constructor fills it and
		/// DoorControlFormats returns it directly.
		/// </summary>
		[NotSerializedAttribute]
		private static readonly IList<DoorControl.IReaderFormat> _defaultDoorControlFormats = new List<Evsator.Application.Framework.DoorControl.IReaderFormat>();

		// User management
		private readonly IList<IUser> _users = new List<IUser>();
		/// <summary>
		/// The user, field, right and event lists are readonly and returned as-is by their
		/// properties, so callers edit them in place and the edits are persisted by Save.
		/// </summary>
		private readonly IList<IUserField> _userFields = new List<IUserField>();
		private readonly IList<IAccessRight> _accessRights = new List<IAccessRight>();
		private readonly IList<PACSEvents> _configuredPacsEvents = new List<PACSEvents>();
		/// <summary>
		/// These hold the chosen device configurations, which are persisted. The device objects
		/// loaded from them live in the NotSerialized _smartcardReader and _fingerScanner.
		/// </summary>
		private ISmartcardReaderConfiguration _configuredCardReader;
		private IFingerprintScannerConfiguration _configuredCaptureDevice;

		private float _FingerprintMatchThreshold = Evsator.Identity.IdentixNecVerificationController.DefaultMatchThreshold;
        /// <summary>
        /// Site-defined profiles only. The AssuranceProfiles getter puts the built-in defaults in
        /// front of these.
        /// </summary>
        private IList<IAssuranceProfile> _assuranceProfiles = new List<IAssuranceProfile>();
		private IJavelinConfiguration _javelinConfiguration;
        private ICardOptions _CardOptions = new DefaultCardOptions ();

        private bool _dataImportUserDefinedTime = false;
        private DateTime _dataImportUserDefinedTimeValue = new DateTime (1970, 1, 1, 0, 0, 0);

		/// <summary>
		/// Created on first access to KeypadDevice and released in Dispose.
		/// </summary>
		[NotSerializedAttribute]
		private IKeypadDevice _keypad;
		
		[NotSerializedAttribute]
		private IFingerprintScannerDevice _fingerScanner;
		
		[NotSerializedAttribute]
		private ISmartcardReader _smartcardReader;
		
		/// <summary>
		/// Live plug-in instances built by SetBlacklistPlugins. They are disposed in Dispose and
		/// exposed through BlacklistPlugin.
		/// </summary>
		[NotSerializedAttribute]
		private List<IBlacklistPlugin> _blacklistPlugins = new List<IBlacklistPlugin>();
		
		/// <summary>
		/// A persisted list that is only returned by PACSPlugins; the active plug-in comes from
		/// pacs.txt instead.
		/// </summary>
		private readonly List<IPACSPluginConfig> _pacsPlugins = new List<IPACSPluginConfig>();
		/// <summary>
		/// Loaded lazily by the PACSPlugin getter. ResetDevices clears it so that the next access
		/// loads it again.
		/// </summary>
		[NotSerializedAttribute]
		private IPACSPlugin _pacsPlugin;

		/// <summary>
		/// Caches the list of capture-device choices. CaptureDevices fills it once and returns it
		/// from then on.
		/// </summary>
		[NotSerializedAttribute]
		private readonly List<IFingerprintScannerConfiguration> fingerScanners = new List<IFingerprintScannerConfiguration>();
		/// <summary>
		/// Caches the installed and loadable blacklist plug-in choices for BlacklistPlugins. It is
		/// separate from the persisted _configuredBlacklistPlugins and from the live
		/// _blacklistPlugins.
		/// </summary>
		[NotSerializedAttribute]
		private readonly List<IBlacklistPluginConfiguration> blacklistPlugins = new List<IBlacklistPluginConfiguration>();

		/// <summary>
		/// Fifteen built-in profiles with ids 1 to 15. Each is built from an id, a display name and
		/// a fixed sequence of flags, and all are shared statically. They always come first in
		/// AssuranceProfiles and are not part of the site-defined list.
		/// </summary>
		[Obfuscation(Exclude=false)]
		[NotSerializedAttribute]
		private static readonly IAssuranceProfile[] _defaultAssuranceProfiles = new IAssuranceProfile[] {
			new AssuranceProfile(1, "CHUID (TWIC)", true, false, false, false, false, false, false,
				true, false, false, false, true, true, false, true, true, false, false, false),
			new AssuranceProfile(2, "CAK (TWIC)", false, false, false, true, false, false, false,
				false, true, false, false, true, true, false, true, true, false, false, false),
			new AssuranceProfile(3, "CHUID + BIO (TWIC)", true, false, true, false, false, true, false,
				true, false, false, true, true, true, false, true, true, false, false, false),
			new AssuranceProfile(4, "CHUID + CAK + BIO (TWIC)", true, false, true, true, false, true, false,
				true, true, false, true, true, true, false, true, true, false, false, false),
			new AssuranceProfile(5, "CHUID (PIV)", true, false, false, false, false, false, false,
				true, false, false, false, true, false, false, true, true, false, false, false),
			new AssuranceProfile(6, "PKI + PIN (PIV)", false, true, false, false, true, false, false,
				false, false, true, false, true, false, false, true, true, false, false, false),
			new AssuranceProfile(7, "PKI + PIN + BIO (PIV)", false, true, true, false, true, true, false,
				false, false, true, true, true, false, false, true, true, false, false, false),
			new AssuranceProfile(8, "CAK (PIV)", false, false, false, true, false, false, false,
				false, true, false, false, true, false, false, true, true, false, false, false),
			new AssuranceProfile(9, "CHUID + CAK (PIV)", true, false, false, true, false, false, false,
				true, true, false, false, true, false, false, true, true, false, false, false),
			new AssuranceProfile(10, "CAK + BIO (PIV)", false, false, true, true, false, true, false,
				false, true, false, true, true, false, false, true, true, false, false, false),
			new AssuranceProfile(11, "Card ONLY (no PKI)", false, false, false, false, false, false, false,
				false, false, false, false, false, false, false, true, true, false, false, false),
			new AssuranceProfile(12, "Card + PIN (no PKI)", false, true, false, false, false, false, false,
				false, false, false, false, false, false, false, true, true, false, false, false),
			new AssuranceProfile(13, "Card + PACS PIN (no PKI)", false, false, false, false, false, false, false,
				false, false, false, false, false, false, true, true, true, false, false, false),
			new AssuranceProfile(14, "Card + PIN + BIO (no PKI)", false, true, false, false, false, true, false,
				false, false, false, false, false, false, false, true, true, false, false, false),
			new AssuranceProfile(15, "Secure Messaging (PIV)", false, false, false, false, false, false, false, false,
				false, false, false, true, false, false, true, true, true, true, true)
		};

		/// <summary>
		/// Fills the shared reader-format list once per process, before any instance exists. Each
		/// entry takes a name, two mask strings and a bit length as its last argument.
		/// </summary>
		static ApplicationConfiguration()
		{
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("GUID 128 Bit PIV-I", "", "", false, 128));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 200 Bit", "", "", false, 200));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 75 Bit TSA", "", "", false, 75));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 75 Bit GSA", "", "", false, 75));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 64 Bit LSB", "", "", false, 64));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 64 Bit MSB", "", "", false, 64));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 48 Bit GSA", "", "", false, 48));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("FASC-N 48 Bit TSA", "", "", false, 48));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("DoD ID Barcode 248 Bit", "", "", false, 248));
			// In the masked formats, the mask length matches the bit count. For example, both
			// 26-bit masks are 26 characters long.
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("Card ID 26 Bit", "PSSSSSSSSCCCCCCCCCCCCCCCCP",
				"eEEEEEEEEEEEEOOOOOOOOOOOOo", false, 26));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("Card ID 34 Bit", "PSSSSSSSSSSSSSSSSCCCCCCCCCCCCCCCCP",
				"eEEEEEEEEEEEEEEEEOOOOOOOOOOOOOOOOo", false, 34));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("Card ID 36 Bit", "PPPSSSSSSSSCCCCCCCCCCCCCCCCCCCCCCCCP",
				"eEEEEEEEEEEEEEEEEEEOOOOOOOOOOOOOOOOo", false, 36));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("Card ID 3702", "SSSSSSSSSSSSSSSSCCCCCCCCCCCCCCCCCCCCP"
				, "", false, 37));
			_defaultDoorControlFormats.Add(new SimpleReaderFormat("Card ID Corporate 1000", "PPSSSSSSSSSSSSCCCCCCCCCCCCCCCCCCCCP"
				, "oXOOOOOOOOOOOOOOOOEEEEEEEEEEEEEEEEe", false, 35));
		}

		/// <summary>
		/// Leaves the framework reference null. Until the ApplicationFramework setter runs, Save,
		/// Get, Set, Remove and the device methods dereference null; only Names guards against it.
		/// </summary>
		public ApplicationConfiguration()
		{
		}

		/// <summary>
		/// Binds the framework immediately, without the version check that the ApplicationFramework
		/// setter performs.
		/// </summary>
		public ApplicationConfiguration(IApplicationFramework framework)
		{
			_applicationFramework = framework;
		}

		/// <summary>
		/// Write-only. Besides binding the framework, it detects a version change since the last
		/// save and re-saves.
		/// </summary>
		public IApplicationFramework ApplicationFramework
		{
			set
			{
				_applicationFramework = value;
                // All four conditions must hold. With a framework, at least one configured panel
                // and a stored softwareVersion that differs from the running version, every panel
                // is stamped as modified.
                if (_applicationFramework != null && _javelinConfiguration != null &&
                    _javelinConfiguration.Panels != null && _javelinConfiguration.Panels.Count > 0 &&
                    softwareVersion != AppFramework.ApplicationVersion)
                {
                    log.Info("Software update detected, ensuring PAM configuration is updated...");
                    UpdateJavelinPanelsLastUpdate();
                    softwareVersion = AppFramework.ApplicationVersion;
                    // Records the new version before saving, so the stored softwareVersion matches
                    // and the next bind does not trigger again.
                    Save();
                }
			}
		}

		/// <summary>
		/// Reloads each configured device and plug-in from its saved configuration, disposing the
		/// old instances first. The first exception aborts the remaining steps, and it is only
		/// logged.
		/// </summary>
		public void ResetDevices()
		{
			try
			{
				if(_configuredCaptureDevice != null)
					SetCaptureDevice(_configuredCaptureDevice);

				if(_configuredCardReader != null)
					SetSmartcardDevice(_configuredCardReader);
			
				if(_configuredBlacklistPlugins != null)
					SetBlacklistPlugins(_configuredBlacklistPlugins);

				// Disposes the PACS plug-in and clears the field so that reading PACSPlugin
				// reloads it from pacs.txt. A null result means the reload failed.
				if(_pacsPlugin != null)
				{
					_pacsPlugin.Dispose();
					_pacsPlugin = null;
					// this should recreate the plugin as necessary
					if(PACSPlugin == null)
						log.ErrorFormat("Error re-initializing PACS plug-in.");
				}
				// Runs last, after the plug-in has been rebuilt.
				_applicationFramework.PACSController.Dispose();
			}
			catch(Exception e)
			{
				log.ErrorFormat("An error occurred while resetting the devices: {0}.", e.Message);
			}
		}

		public bool UseFascNAsFederalPivICardID
		{
			get { return _useFascNAsFederalPivICardID; }
			set {
				_useFascNAsFederalPivICardID = value;
			}
		}
        
		public bool DataImportUserDefinedTime
		{
			get {
				return _dataImportUserDefinedTime;
			}
			set {
				_dataImportUserDefinedTime = value;
			}
		}

        public DateTime DataImportUserDefinedTimeValue
		{
			get {
				return _dataImportUserDefinedTimeValue;
			}
			set {
				_dataImportUserDefinedTimeValue = value;
			}
		}

        // Assurance Profile Users (defined by each individual site)
		public IList<IAssuranceProfile> AssuranceProfiles
		{
			// Builds a new list on every call: the 15 defaults, then each site profile whose
			// IsReadonly is false. With two site profiles, one of them read-only, it returns 16
			// entries.
			get
			{
				List<IAssuranceProfile> list = new List<IAssuranceProfile>(_defaultAssuranceProfiles);
				foreach (IAssuranceProfile profile in _assuranceProfiles)
				{
					// Readonly profiles are skipped
                    if (!profile.IsReadonly)
						list.Add(profile);
				}
				
				return list;
			}
			// Stamps all panels as modified when the new list differs in count or in any element
			// by index and Equals. The list is then stored as given.
			set {
				if (_assuranceProfiles.Count != value.Count) {
					UpdateJavelinPanelsLastUpdate();
				} else {
					for (int i = 0; i < _assuranceProfiles.Count; i++) {
						if (!_assuranceProfiles[i].Equals(value[i])) {
							UpdateJavelinPanelsLastUpdate();
							break;
						}
					}
				}
				_assuranceProfiles = value;
			}
		}

		/// <summary>
		/// Returns a separate copy of AssuranceProfiles, so adding to or removing from the result
		/// does not affect the configuration.
		/// </summary>
		public IList<IAssuranceProfile> FilteredAssuranceProfiles
		{
			get {
				IList<IAssuranceProfile> list = new List<IAssuranceProfile>();
				foreach (IAssuranceProfile profile in AssuranceProfiles) {
					list.Add(profile);
				}
				return list;
			}
		}
        
        public bool RunBlacklistUpdater
        {
			get { return _runBlacklistUpdater; }
			set { _runBlacklistUpdater = value; }
		}
        
        public int BlacklistUpdaterInterval
        {
			get { return _blacklistUpdaterInterval; }
			set { _blacklistUpdaterInterval = value; }
		}

		public bool AutoAddClients
		{
			get { return _autoAddClients; }
			set { _autoAddClients = value; }
		}

		public bool CheckBlacklistsRegistration
		{
			get { return _checkBlacklistsRegistration; }
			set { _checkBlacklistsRegistration = value; }
		}

		// Javelin Configuration
        public IJavelinConfiguration JavelinConfiguration
		{
			get
			{
				return _javelinConfiguration;
			}
			set {
				// A new configuration that differs, or the first one assigned, marks every panel
				// as modified after it is stored. Per-panel timestamp tracking runs only when
				// Equals reports the old and new configurations as equal.
				bool modified = _javelinConfiguration == null || !_javelinConfiguration.Equals(value);
				if (!modified) {
					// Pairs each incoming panel with the old panels so that its timestamps carry
					// over unchanged, or move to the current time where that panel differs.
					if (_javelinConfiguration.Panels != null && value.Panels != null) {
						foreach (IJavelinPanel panel in value.Panels) {
							foreach (IJavelinPanel oldPanel in _javelinConfiguration.Panels) {
								// PAMv4 panels are matched by PamLockId, and all other types by
								// IP. For example, a non-PAMv4 panel at a given IP pairs only with
								// the old panel at that same IP, whatever their lock ids.
								if ((panel.Type == PanelType.PAMv4 || panel.IP == oldPanel.IP) &&
										(panel.Type != PanelType.PAMv4 || panel.PamLockId == oldPanel.PamLockId)) {
									bool panelModified = !panel.Equals(oldPanel);
									// An unchanged panel keeps its old LastModified, and a changed
									// one gets the current time.
									panel.LastModified = panelModified ? DateTime.Now : oldPanel.LastModified;
									if (!panelModified && panel.Readers != null && panel.Readers.Count > 0) {
										for (int i = 0; i < panel.Readers.Count; i++) {
											// For an unchanged panel, each reader at the same
											// index gets the current time only if its
											// AssuranceProfile differs from the old reader's.
											// Otherwise the reader keeps its previous timestamp.
											panel.Readers[i].AssuranceProfileLastModified = panel.Readers[i].AssuranceProfile !=
																							oldPanel.Readers[i].AssuranceProfile ?
																							DateTime.Now : oldPanel.Readers[i].AssuranceProfileLastModified;
										}
									}
									// For PAMv4 panels, a change to either output format stamps
									// PamWiegandTimestamp with the current time, whether or not
									// the panel itself compared equal.
									if (panel.Type == PanelType.PAMv4) {
										if (panel.FascNOutputFormat != oldPanel.FascNOutputFormat ||
												panel.UuidGuidOutputFormat != oldPanel.UuidGuidOutputFormat)
											panel.PamWiegandTimestamp = DateTime.Now;
									}
								}
							}
						}
					}
				}
				// Stored before the stamping below, so that UpdateJavelinPanelsLastUpdate walks
				// the new panels.
				_javelinConfiguration = value;
				if (modified)
                    UpdateJavelinPanelsLastUpdate();
			}
		}

        /// <summary>
        /// Sets LastModified to the current time on every panel of the current configuration. It
        /// does nothing when there is no configuration or no panel list.
        /// </summary>
        private void UpdateJavelinPanelsLastUpdate()
        {
			if (_javelinConfiguration != null && _javelinConfiguration.Panels != null) {
				foreach (IJavelinPanel panel in _javelinConfiguration.Panels) {
					panel.LastModified = DateTime.Now;
				}
			}
        }

		public string UserId
		{
			get { return _userId; }
			set { _userId = value; }
		}

		public string UserName
		{
			get { return _userName; }
			set { _userName = value; }
		}

		public UserRole Role
		{
			get { return _userRole; }
			set { _userRole = value; }
		}

		public bool UsePin
		{
			get { return _usePin; }
			set { _usePin = value; }
		}

		public int TwicMode
		{
			get { return _twicMode; }
			set { _twicMode = value; }
		}

		public bool LimitFingerprintMatchRetries
		{
			get { return _LimitFingerprintMatchRetries; }
			set { _LimitFingerprintMatchRetries = value; }
		}

		public int FingerprintMatchRetries
		{
			get { return _FingerprintMatchRetries; }
			set { _FingerprintMatchRetries = value; }
		}

		public string ServerUrl
		{
			get { return _serverUrl; }
			set { _serverUrl = value; }
		}

		public int ServerPort
		{
			get { return _serverPort; }
			set { _serverPort = value; }
		}

		public bool UseSsl
		{
			get { return _useSsl; }
			set { _useSsl = value; }
		}

		public string SslCertificate
		{
			get { return _sslCertificate; }
			set { _sslCertificate = value; }
		}

		public string SslPassword
		{
			get { return _sslPassword; }
			set { _sslPassword = value; }
		}

		public bool EnableMpxServer
		{
			get { return _enableMpxServer; }
			set { _enableMpxServer = value; }
		}

		public string MpxServerUrl
		{
			get { return _mpxServerUrl; }
			set { _mpxServerUrl = value; }
		}

		public int MpxServerPort
		{
			get { return _mpxServerPort; }
			set { _mpxServerPort = value; }
		}

		public string DataStorageProvider
		{
			get {return _dataStorageProvider;}
			set {_dataStorageProvider = value;}
		}

		public string ConnectionString
		{
			get {return _connectionString;}
			set {_connectionString = value;}
		}

		public string ReportsConnectionString
		{
			get {return _reportsConnectionString;}
			set {_reportsConnectionString = value;}
		}

		public bool EncryptCredentialDb
		{
			get {return _encryptCredentialDb;}
			set {_encryptCredentialDb = value;}
		}

		public bool StoreBiometrics
		{
			get {return _storeBiometrics;}
			set {_storeBiometrics = value;}
		}

		public bool CaptureFingerprintImage
		{
			get {return _captureFingerprintImage;}
			set {_captureFingerprintImage = value;}
		}

		public bool VerifyFingerprintImage
		{
			get {return _verifyFingerprintImage;}
			set {_verifyFingerprintImage = value;}
		}

		public bool EnableCertificateHandling
		{
			get {return _certificateHandling;}
			set {_certificateHandling = value;}
		}

		public bool CheckOptionalCertificates
		{
			get {return _optionalCerts;}
			set {_optionalCerts = value;}
		}

		public bool PromptForRegistration
		{
			get {return _promptForRegistration;}
			set	{_promptForRegistration = value;}
		}

		public OnlineMode OnlineMode
		{
			get { return _onlineMode; }
			set { _onlineMode = value; }
		}

		public bool SendAuditRecordToServer
		{
			get { return _sendAuditRecordToServer; }
			set { _sendAuditRecordToServer = value; }
		}

		public bool LookupTwicPersonData
		{
			get { return _lookupPersonData; }
			set { _lookupPersonData = value; }
		}

		public bool RequirePersonData
		{
			get { return _requirePersonData; }
			set { _requirePersonData = value; }
		}

		public IUserTitle UserTitle
		{
			get { return _userTitle; }
			set { _userTitle = value; }
		}
  
        /// <summary>
        /// Always lies under DataDirectoryFull. For example, a DataDirectory of C:\data gives
        /// C:\data\offline.
        /// </summary>
        public string OfflineFolder
        {
            get { return Path.Combine(DataDirectoryFull, "offline"); }
        }

		public string DataDirectory
		{
			get { return _dataDirectory; }
			set { _dataDirectory = value; }
		}

		/// <summary>
		/// An empty DataDirectory means the application directory. Any other value is returned
		/// unchanged, whether relative or absolute.
		/// </summary>
		public string DataDirectoryFull
		{
			get
			{
				if (_dataDirectory == "")
					return AppFramework.ApplicationDirectory;
				else
					return _dataDirectory;
			}
		}
        
        public bool CertManagerRunOnSchedule
        {
			get {return _certManagerRunOnSchedule;}
			set {_certManagerRunOnSchedule = value;}
		}

		public int CertManagerInterval
		{
			get {return _certManagerInterval;}
			set {_certManagerInterval = value;}
		}

		public string CertManagerParams
		{
			get {return _certManagerParams;}
			set {_certManagerParams = value;}
		}

		public IList<DateTime> CertManagerRunTimes
		{
			get { return _certManagerRunTimes; }
			set { _certManagerRunTimes = value; }
		}

		public bool CertManagerAutoSchedule
		{
			get {return _certManagerAutoSchedule;}
			set {_certManagerAutoSchedule = value;}
		}
		
		public bool SuspendBadgeInPacs
		{
			get {return _suspendBadgeInPacs;}
			set {_suspendBadgeInPacs = value;}
		}
        public bool EnableGracePeriod
        {
            get { return _enableGracePeriod; }
            set { _enableGracePeriod = value; }
        }

        public int GracePeriodLength
        {
            get { return _gracePeriodLength; }
            set { _gracePeriodLength = value; }
        }

        public bool DataImportAutoSchedule
        {
            get { return _dataImportAutoSchedule; }
            set { _dataImportAutoSchedule = value; }
        }

        public int DataImportRunFrequency
        {
            get { return _dataImportRunFrequency; }
            set { _dataImportRunFrequency = value; }
        }

        public FrequencyUnits DataImportRunFrequencyUnits
        {
            get { return _dataImportRunFrequencyUnits; }
            set { _dataImportRunFrequencyUnits = value; }
        }
        public bool EnablePacsDataImport
        {
            get { return _enablePacsDataImport; }
            set { _enablePacsDataImport = value; }
        }
        public bool EnablePacsCardStatusImport
        {
            get { return _enablePacsCardStatusImport; }
            set { _enablePacsCardStatusImport = value; }
        }
        public bool EnablePacsAccessRightImport
        {
            get { return _enablePacsAccessRightImport; }
            set { _enablePacsAccessRightImport = value; }
        }

		public bool ReadPivCert
		{
			get { return _readPivCert; }
			set { _readPivCert = value; }
		}

		public bool SyncOnStartup
		{
			get { return _syncOnStartup; }
			set { _syncOnStartup = value; }
		}
		
		public DateTime LastSync
		{
			get { return _lastSync; }
			set { _lastSync = value; }
		}

		public string TemplateFilename
		{
			get { return _templateFilename; }
			set { _templateFilename = value; }
		}

        public bool EnableSdk
        {
            get { return _enableSdk; }
            set { _enableSdk = value; }
        }

        public int SdkPort
        {
            get { return _sdkPort; }
            set { _sdkPort = value; }
        }

        public bool SdkUseSsl
        {
            get { return _sdkUseSsl; }
            set { _sdkUseSsl = value; }
        }

        public string SdkSslCertificate
        {
            get { return _sdkSslCertificate; }
            set { _sdkSslCertificate = value; }
        }

        public string SdkSslPassword
        {
            get { return _sdkSslPassword; }
            set { _sdkSslPassword = value; }
        }

        public bool SdkRequireClientCert
        {
            get { return _sdkRequireClientCert; }
            set { _sdkRequireClientCert = value; }
        }

        public IList<ISdkClient> SdkClients
        {
            get { return _sdkClients; }
        }

        public bool EnableBinarySdk
        {
            get { return _enableBinarySdk; }
            set { _enableBinarySdk = value; }
        }

        public int BinarySdkPort
        {
            get { return _binarySdkPort; }
            set { _binarySdkPort = value; }
        }

        public bool EnableJavelin
        {
            get { return _enableJavelin; }
            set { _enableJavelin = value; }
        }

        public int JavelinPort
        {
            get { return _javelinPort; }
            set { _javelinPort = value; }
        }

        public bool EnablePamApi
        {
            get { return _enablePamApi; }
            set { _enablePamApi = value; }
        }

        public int PamApiPort
        {
            get { return _pamApiPort; }
            set { _pamApiPort = value; }
        }

        public bool SdkForceBlacklistCheck
        {
            get { return _sdkForceBlacklistCheck; }
            set { _sdkForceBlacklistCheck = value; }
        }

        public bool EnableIdPublish
        {
            get { return _enableIdPublish; }
            set { _enableIdPublish = value; }
        }

        public int IdPublishPort
        {
            get { return _idPublishPort; }
            set { _idPublishPort = value; }
        }

        public bool IdPublishUseSsl
        {
            get { return _idPublishUseSsl; }
            set { _idPublishUseSsl = value; }
        }

        public string IdPublishSslCertificate
        {
            get { return _idPublishSslCertificate; }
            set { _idPublishSslCertificate = value; }
        }

        public string IdPublishSslPassword
        {
            get { return _idPublishSslPassword; }
            set { _idPublishSslPassword = value; }
        }

        public IList<ISdkClient> IdPublishClients
        {
            get { return _idPublishClients; }
        }

        public bool IdPublishRequireClientCert
        {
            get { return _idPublishRequireClientCert; }
            set { _idPublishRequireClientCert = value; }
        }

        public bool EnableEmailAlerts
        {
            get { return _enableEmailAlerts; }
            set { _enableEmailAlerts = value; }
        }

        public string SmtpServer
        {
            get { return _smtpServer; }
            set { _smtpServer = value; }
        }

        public string Recipients
        {
            get { return _recipients; }
            set { _recipients = value; }
        }

        public string FromAddress
        {
            get { return _fromAddress; }
            set { _fromAddress = value; }
        }

        public bool EmailInBatch
        {
            get { return _emailInBatch; }
            set { _emailInBatch = value; }
        }

		public IDoorControlOptions DoorControlOptions
		{
			get { return doorControlOptions; }
			// Stores a new SimpleDoorControlOptions constructed from the given value rather than
			// the passed instance itself.
			set { doorControlOptions = new SimpleDoorControlOptions(value); }
		}

		public ICollection<IReaderFormat> DoorControlFormats
		{
			// Returns the shared static list, so the same formats are seen by every instance.
			get { return _defaultDoorControlFormats; }
		}

		/// <summary>
		/// Not cached: each access queries the reader subsystem again and builds a new read-only
		/// list.
		/// </summary>
		public ICollection<ISmartcardReaderConfiguration> CardReaderDevices
		{
			get
			{
				List<ISmartcardReaderConfiguration> list = new List<ISmartcardReaderConfiguration>();
				// The SmartcardReader used for enumeration is disposed as soon as its names have
				// been read.
				using(SmartcardReader reader = new SmartcardReader())
				{
					IList<string> readers = reader.GetReaders();
					if(readers.Count > 0)
					{
						// add the real reader(s)
						foreach(string name in readers)
						{
							SmartcardReaderConfiguration config = new SmartcardReaderConfiguration();
							config.Name = name;
							config.Description = "Smart Card Reader";
							config.AssemblyPath = "Smartcard Library.dll";
							list.Add(config);
						}
					}
				}

				// check for the test reader.
				string testPluginFile = Path.Combine(AppFramework.ApplicationDirectory,
					"Test Smartcard Reader.dll");
				// Offers the test reader only when its assembly sits in the application directory,
				// whether or not any real reader was found.
				if(File.Exists(testPluginFile))
				{
					SmartcardReaderConfiguration config2 = new SmartcardReaderConfiguration();
					config2.Name = "Test Smart Card Reader";
					config2.Description = "Test Smart Card Reader";
					config2.AssemblyPath = "Test Smartcard Reader.dll";
					list.Add(config2);
				}

				// A read-only wrapper, so callers cannot add entries to the returned collection.
				return list.AsReadOnly();
			}
		}

		public ICollection<IFingerprintScannerConfiguration> CaptureDevices
		{
			get
			{
				// Filled on first use only, with six fixed capture-device entries and an optional
				// test device. Later calls return the same cached list without checking files
				// again.
				if(fingerScanners.Count == 0)
				{
					FingerprintScannerConfiguration f = new FingerprintScannerConfiguration();
					f.Name = "Identix Capture Device";
					f.Description = "Identix Capture Device";
					f.AssemblyPath = "Identix Capture Plugin.dll";
					fingerScanners.Add(f);

					f = new FingerprintScannerConfiguration();
					f.Name = "Lumidigm Capture Device";
					f.Description = "Lumidigm Capture Device";
					f.AssemblyPath = "Lumidigm Capture Plugin.dll";
					fingerScanners.Add(f);

					f = new FingerprintScannerConfiguration();
					f.Name = "SecuGen Capture Device";
					f.Description = "SecuGen Capture Device";
					f.AssemblyPath = "SecuGen Capture Plugin.dll";
					fingerScanners.Add(f);

					f = new FingerprintScannerConfiguration();
					f.Name = "UPEK Capture Device";
					f.Description = "UPEK Capture Device";
					f.AssemblyPath = "UPEK Capture Plugin.dll";
					fingerScanners.Add(f);
                    
					f = new FingerprintScannerConfiguration();
					f.Name = "MorphoTrak Capture Device";
					f.Description = "MorphoTrak Capture Device";
					f.AssemblyPath = "MorphoTrak Capture Plugin.dll";
					fingerScanners.Add(f);

					f = new FingerprintScannerConfiguration();
					f.Name = "AuthenTec Capture Device";
					f.Description = "AuthenTec Capture Device";
					f.AssemblyPath = "AuthenTec Capture Plugin.dll";
					fingerScanners.Add(f);

					// The test device's presence is checked only during the first fill. An
					// assembly added later is not picked up until a new instance is created.
					string testPluginFile = Path.Combine(AppFramework.ApplicationDirectory,
									"Test Capture Device.dll");
					if(File.Exists(testPluginFile))
					{
						f = new FingerprintScannerConfiguration();
						f.Name = "Test Capture Device";
						f.Description = "Test Capture Device";
						f.AssemblyPath = "Test Capture Device.dll";
						fingerScanners.Add(f);
					}
				}
				
				return fingerScanners.AsReadOnly();
			}
		}

		/// <summary>
		/// Discovers the blacklist plug-ins that are both present and loadable. The result is
		/// cached only if at least one survives; an empty result causes the discovery to run again
		/// on the next call.
		/// </summary>
		public ICollection<IBlacklistPluginConfiguration> BlacklistPlugins
		{
			get
			{
				if(blacklistPlugins.Count == 0)
				{
					// This first instance is used only when the PKI assembly exists. The CCL entry
					// always gets its own instance.
					BlacklistPluginConfiguration config = new BlacklistPluginConfiguration();

					// check for PKI Plugin
					if(File.Exists(Path.Combine(AppFramework.ApplicationDirectory, "PKI Plugin.dll")))
					{
						config.Name = "PKI Plugin";
						config.Description = "PKI Plugin";
						config.AssemblyPath = "PKI Plugin.dll";
						blacklistPlugins.Add(config);
					}
					
					// check for TWIC CCL Plugin
					if(File.Exists(Path.Combine(AppFramework.ApplicationDirectory, "TWIC CCL Plugin.dll")))
					{
						config = new BlacklistPluginConfiguration();
						config.Name = "TWIC CCL Plugin";
						config.Description = "TWIC CCL Plugin";
						config.AssemblyPath = "TWIC CCL Plugin.dll";
						blacklistPlugins.Add(config);
					}
					
					// only return a collection of valid plug-ins
					// verify each plug-in, so we have an accurate list
					List<IBlacklistPluginConfiguration> plugins = new List<IBlacklistPluginConfiguration>();
					// Loads each candidate once, purely to prove it can be loaded. Failures are
					// logged as warnings and dropped from the list.
					foreach(IBlacklistPluginConfiguration plugin in blacklistPlugins)
					{
						try
						{
                            DynamicLoader.Load<IBlacklistPlugin>(plugin.AssemblyPath);
							plugins.Add(plugin);
						}
						catch(Exception x)
						{
							ApplicationConfiguration.log.WarnFormat("Could not load {0}: {1}", plugin.Name, x.Message);
						}
					}
					// Replaces the candidates with the survivors, so the cache holds only plug-ins
					// that loaded.
					blacklistPlugins.Clear();
					blacklistPlugins.AddRange(plugins);
				}
				
				return blacklistPlugins.AsReadOnly();
			}
		}

		public ICollection<IUser> Users
		{
			get { return _users; }
		}

		public ICollection<IUserField> UserFields
		{
			get { return _userFields; }
		}

		public ICollection<IAccessRight> AccessRights
		{
			get { return _accessRights; }
		}

		public ICollection<PACSEvents> PacsEvents
		{
			get { return _configuredPacsEvents; }
		}

		public IKeypadDevice KeypadDevice
		{
			get
			{
				// Created lazily on first access and then reused until Dispose.
				if(_keypad == null)
					_keypad = new KeypadDevice();
				
				return _keypad;
			}
		}

		public IFingerprintScannerDevice CaptureDevice
		{
			get { return _fingerScanner; }
		}

		public ISmartcardReader SmartcardReader
		{
			get { return _smartcardReader; }
		}

		// Blacklist Plugins
		public ICollection<IBlacklistPlugin> BlacklistPlugin
		{
			get { return _blacklistPlugins; }
		}

		/// <summary>
		/// Moves a plug-in's settings from loose legacy keys to a single dictionary stored under
		/// "Plugin.Config." plus the plug-in's internal name. It returns early when the plug-in
		/// declares no legacy keys or none has a stored value.
		/// </summary>
		public void ConvertLegacyPluginConfiguration(IConfigurationSerializer serializer, IPACSPlugin plugin)
		{
			IList<string> legacyKeys = plugin.LegacyConfigDataKeys;
			if (legacyKeys == null || legacyKeys.Count == 0)
				// Nothing to do!
				return;

			ApplicationConfiguration.log.DebugFormat("Converting legacy configuration information for {0}.",
			                                         plugin.DisplayName);
			
			// Declares every legacy key as an optional object-typed element, so any stored value
			// fits the metadata.
			Config.IConfigMetaDataBuilder builder = new Evsator.Application.Framework.Config.ConfigMetaDataBuilder();
			foreach (string key in legacyKeys) {
				builder
					.NewConfigMetaDataElement()
						.PutConfigMetaDataElementOptional()
						.PutConfigMetaDataElementFriendlyName(key)
						.PutConfigMetaDataElementName(key)
						.PutConfigMetaDataElementValueType(typeof (object));
			}
			
			bool foundLegacyConfigInformation = false;
			Config.ConfigData config = new Config.ConfigData(builder.ToConfigMetaData());
			foreach (string key in legacyKeys) {
				// A key with no stored (null) value is left out of the data passed to the plug-in.
				object o = serializer.Get<object>(key);
				if (o != null) {
					config.Put(key, o);
					foundLegacyConfigInformation = true;
				}
			}
			if (!foundLegacyConfigInformation)
				// Nothing to do!
				return;
			
			// A null result leaves the legacy keys in place, so the conversion is attempted again
			// on the next load.
			Config.IConfigData newConfig = plugin.ConvertLegacyConfigData(config);
			if (newConfig == null) {
				ApplicationConfiguration.log.ErrorFormat("Could not convert legacy configuration information!");
				return;
			}
			
			// Flattens the converted data into a dictionary because the serializer stores the
			// plug-in configuration in that form.
			IDictionary<string, object> dict = new Dictionary<string, object>();
			foreach (string key in newConfig.Keys) {
				dict.Add(key, newConfig.Get(key));
			}

			ApplicationConfiguration.log.Info("Storing new (converted) configuration information.");
			// The new data is written before the legacy keys are deleted. If Set throws, the
			// legacy values are still there.
			serializer.Set("Plugin.Config." + plugin.InternalName, dict);

			ApplicationConfiguration.log.Info("Deleting legacy configuration information for " + plugin.DisplayName + ".");
			foreach (string key in legacyKeys) {
				serializer.Remove(key);
			}
		}

        /// <summary>
        /// Loads the PACS plug-in lazily, at most once per successful load. Any exception is logged
        /// and null is returned, so the next access tries again.
        /// </summary>
        public IPACSPlugin PACSPlugin
		{
            get
            {
                if (_pacsPlugin == null) {
                    try {
                        // pacs.txt lives in the configuration directory. Only its first line that
                        // is not empty and does not start with ';' is used, as an assembly path
                        // relative to the application directory.
                        string cfgFilename = Path.Combine(AppFramework.ConfigurationDirectory, "pacs.txt");
                        if (File.Exists(cfgFilename)) {
                            using (StreamReader sr = File.OpenText(cfgFilename)) {
                                while (!sr.EndOfStream) {
                                    string line = sr.ReadLine();
                                    if (!string.IsNullOrEmpty(line) && line[0] != ';') {
                                        string assemblyPath = Path.Combine(AppFramework.ApplicationDirectory, line);
			
                                        // A missing assembly stops the scan; later lines in
                                        // pacs.txt are never tried.
                                        if (!File.Exists(assemblyPath))
                                            break;
			
                                        // Requires _applicationFramework, because the conversion
                                        // and configuration steps below read its ConfigSerializer.
                                        _pacsPlugin = DynamicLoader.Load<IPACSPlugin>(assemblyPath);
                                        if (_pacsPlugin == null)
                                            break;

										// Convert legacy plugin configuration (if necessary)
										ConvertLegacyPluginConfiguration(_applicationFramework.ConfigSerializer, _pacsPlugin);

                                        // Load new, converted configuration data (if it was necessary)
                                        IDictionary<string, object> data = _applicationFramework.ConfigSerializer.Get<IDictionary<string, object>> ("Plugin.Config." + _pacsPlugin.InternalName);
                                        // Starts from an empty configuration built from the
                                        // plug-in's own metadata, then copies in every stored
                                        // pair, including any that
                                        // ConvertLegacyPluginConfiguration just wrote.
                                        Config.IConfigData pluginConfig = _pacsPlugin.ConfigurationMetaData.NewConfiguration();
                                        if (data != null && data.Count > 0) {
											foreach (KeyValuePair<string, object> pair in data) {
                                            	pluginConfig.Put (pair.Key, pair.Value);
											}
                                        }
                                        _pacsPlugin.Configuration = pluginConfig;
                                        // Stops after the first usable line, so at most one
                                        // plug-in is loaded.
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    catch(Exception e) {
                        // Loading errors are logged here, and _pacsPlugin may then be null, or
                        // hold a loaded plug-in whose Configuration was not yet assigned if the
                        // failure came after the load.
                        log.ErrorFormat("An error occurred while initializing the PACS plugin: {0}.", e.Message);
                    }
                }
                return _pacsPlugin;
            }
		}

		public IList<IPACSPluginConfig> PACSPlugins
		{
			get {
				return _pacsPlugins;
			}
		}

		// SmartcardReaders
		public ISmartcardReaderConfiguration ConfiguredCardReader
		{
			get { return _configuredCardReader; }
		}

		// CaptureDevices
		public IFingerprintScannerConfiguration ConfiguredCaptureDevice
		{
			get { return _configuredCaptureDevice; }
		}

		// BlacklistPlugins
        public ICollection<IBlacklistPluginConfiguration> ConfiguredBlacklistPlugins
        {
			// Recomputed on every access. A saved choice whose assembly no longer loads is logged
			// as an error and left out, while _configuredBlacklistPlugins itself stays unchanged.
			get
			{
				List<IBlacklistPluginConfiguration> result = new List<IBlacklistPluginConfiguration>();

				foreach(IBlacklistPluginConfiguration plugin in _configuredBlacklistPlugins)
				{
					try
					{
						DynamicLoader.Load<IBlacklistPlugin>(plugin.AssemblyPath);
						result.Add(plugin);
					}
					catch(Exception x)
					{
						ApplicationConfiguration.log.ErrorFormat("Couldn't load blacklist plugin: {0}", x.Message);
					}
				}

				return result;
			}
		}

		/// <summary>
		/// Persists this object, then, in single-PACS mode, the PACS plug-in's configuration in the
		/// same dictionary form that PACSPlugin reads back.
		/// </summary>
		public void Save()
		{
			// Save the main application configuration
			_applicationFramework.ConfigSerializer.Set("ApplicationConfiguration", this);

			// Save the plug-in configuration information in a PACS-specific
			// manner (i.e., use the AppFrameworkPACSAdapter).
			
			if (!_applicationFramework.PACSController.IsMultiPACS) {
                // Save configuration information in using IConfigSerializer
                IDictionary<string, object> data = new Dictionary<string, object>();
                // Reading PACSPlugin here may trigger the lazy load. If it yields null, the
                // exception is not caught inside Save.
                foreach (string id in PACSPlugin.Configuration.Keys) {
                    data.Add(id, PACSPlugin.Configuration.Get(id));
                }
                _applicationFramework.ConfigSerializer.Set("Plugin.Config." + PACSPlugin.InternalName, data);
			}
			
			// Publishes the effective data directory to Directories after each save, and then logs
			// the settings.
			Directories.DataDir = DataDirectoryFull;
			LogConfigSettings();
		}

		#region State methods
		/// <summary>
		/// Pass-through to the framework's serializer, so the framework must be set.
		/// </summary>
		public T Get<T>(string objectName)
		{
			return _applicationFramework.ConfigSerializer.Get<T>(objectName);
		}

		public void Set(string objectName, object obj)
		{
			_applicationFramework.ConfigSerializer.Set(objectName, obj);
		}
		#endregion State methods

		#region IDictionary-like methods

		/// <summary>
		/// The only serializer pass-through that tolerates a missing framework; it returns an empty
		/// array in that case.
		/// </summary>
		public string[] Names
		{
			get
			{
				if (_applicationFramework != null)
					return _applicationFramework.ConfigSerializer.Names;
				else
					return new string[0];
			}
		}

		public void Remove(string name)
		{
			_applicationFramework.ConfigSerializer.Remove(name);
		}

		public void Clear()
		{
			// Takes the names as an array first and then removes each entry in turn.
			string[] names = Names;
			foreach (string n in names) {
				_applicationFramework.ConfigSerializer.Remove(n);
			}
		}
		#endregion IDictionary-like methods

		/// <summary>
		/// Replaces the live reader with one loaded from the given configuration. Passing null
		/// disposes the current reader and leaves none.
		/// </summary>
		public void SetSmartcardDevice(ISmartcardReaderConfiguration smartCard)
		{
			// dispose old smartcard reader, if it exists
            if (_smartcardReader != null)
            {
                _smartcardReader.Dispose();
            }
            _smartcardReader = null;

			// load new smartcard reader
            if (smartCard != null)
            {
                // The display name comes from the configuration, so the loaded reader carries the
                // name that was chosen.
                _smartcardReader = DynamicLoader.Load<ISmartcardReader>(smartCard.AssemblyPath);
                _smartcardReader.Name = smartCard.Name;
            }

			// let this ride, even if load failed: allows prompt to choose smartcard reader
			_configuredCardReader = smartCard;
		}

		/// <summary>
		/// Works like SetSmartcardDevice, except that no name is copied onto the loaded scanner.
		/// </summary>
		public void SetCaptureDevice(IFingerprintScannerConfiguration fingerPrint)
		{
			// dispose old fingerprint scanner, if it exists
            if (_fingerScanner != null)
            {
                _fingerScanner.Dispose();
            }
            _fingerScanner = null;

			// load new fingerprint scanner
            if(fingerPrint != null)
            {
                _fingerScanner = DynamicLoader.Load<IFingerprintScannerDevice>(fingerPrint.AssemblyPath);
            }

            // let this ride, even if load failed: allows prompt to choose fingerprint scanner
			_configuredCaptureDevice = fingerPrint;
		}

		/// <summary>
		/// Rebuilds the live plug-in list from the given configurations, loading and initializing
		/// each one in order. An exception from any plug-in stops the loop; by then the new
		/// configurations are already stored and the plug-ins before it are kept.
		/// </summary>
		public void SetBlacklistPlugins(ICollection<IBlacklistPluginConfiguration> blackLists)
        {
			// The configuration is stored before loading, so ResetDevices later retries the same
			// set.
			_blacklistPlugins = new List<IBlacklistPlugin>();
			_configuredBlacklistPlugins = blackLists;

			foreach (IBlacklistPluginConfiguration bpc in _configuredBlacklistPlugins)
			{
                // load the blacklist
                IBlacklistPlugin plugin = DynamicLoader.Load<IBlacklistPlugin>(bpc.AssemblyPath);
				// intialize the blacklist
                plugin.Initialize(_applicationFramework.ConfigSerializer, _applicationFramework.LicenseController);
                // store the blacklist
				_blacklistPlugins.Add(plugin);
			}
		}
		
		/// <summary>
		/// Static, so the "Core startup" line is written once per process no matter how many
		/// instances call LogConfigSettings.
		/// </summary>
		static bool firstRun = false;
        /// <summary>
        /// Carries no NotSerialized attribute, unlike the runtime fields, and is compared with the
        /// running version in the ApplicationFramework setter.
        /// </summary>
        string softwareVersion;

		/// <summary>
		/// Called at the end of each Save. It always needs the framework's LicenseController, and
		/// at debug level it also needs VerificationController.
		/// </summary>
		public void LogConfigSettings()
		{
			if (!firstRun) {
				log.InfoFormat("Core startup [{0}, {1}]", AppFramework.ApplicationVersion,
					_applicationFramework.LicenseController.SystemID);
				firstRun = true;
			}

			if(log.IsDebugEnabled)
			{
				log.DebugFormat("Software ID: {0} {1}", AppFramework.ApplicationTitle, AppFramework.ApplicationVersion);
				log.DebugFormat("OS Version: {0} ({1}), language: {2} / {3}", Environment.OSVersion,
				                Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine),
				                System.Globalization.CultureInfo.CurrentCulture,
				                System.Globalization.CultureInfo.CurrentUICulture);
				log.DebugFormat("User: {0}\\{1}", Environment.UserDomainName, Environment.UserName);
				log.DebugFormat("Machine Name: {0}", Environment.MachineName);
				log.DebugFormat("System ID: {0}", _applicationFramework.LicenseController.SystemID);
				log.DebugFormat("Legacy System ID: {0}", _applicationFramework.LicenseController.LegacySystemID);
				log.DebugFormat("Machine ID: {0}", _applicationFramework.LicenseController.MachineID);
				// A licence whose expiry falls in the year checked here is logged as "never"; any
				// other expiry is shown as month/day/year.
				log.DebugFormat("Expires: {0}", (_applicationFramework.LicenseController.ExpirationDate.Year == 2038) ?
					"never" : _applicationFramework.LicenseController.ExpirationDate.ToString("MM/dd/yyyy"));
				log.DebugFormat("pivCLASS Workstation: Registration {0}",
					(_applicationFramework.LicenseController.Options[LicenseOptions.WorkstationRegistration]) ? "yes" : "no");
				log.DebugFormat("pivCLASS Workstation: Audit {0}",
					(_applicationFramework.LicenseController.Options[LicenseOptions.WorkstationAudit]) ? "yes" : "no");
				log.DebugFormat("pivCLASS Mobile: Validation {0}",
					(_applicationFramework.LicenseController.Options[LicenseOptions.MobileValidation]) ? "yes" : "no");
				log.DebugFormat("pivCLASS Mobile: Registration {0}",
					(_applicationFramework.LicenseController.Options[LicenseOptions.MobileRegistration]) ? "yes" : "no");
				log.DebugFormat("Door control post-validation: {0}", (doorControlOptions.UseDoorControl) ? "yes" : "no");
				log.DebugFormat("Door control post-registration: {0}",
					(doorControlOptions.UseDoorControlInRegistrationMode) ? "yes" : "no");
				log.DebugFormat("Current operator: {0}", _userId);
				log.DebugFormat("Require PIN: {0}", (_usePin) ? "yes" : "no");
				log.DebugFormat("Smart card device: {0}", (_configuredCardReader == null) ? "none" : _configuredCardReader.Name);
				log.DebugFormat("Verify fingerprint: {0}", (_verifyFingerprintImage) ? "yes" : "no");
				log.DebugFormat("Fingerprint capture device: {0}", (_configuredCaptureDevice == null) ? "none" : _configuredCaptureDevice.Name);
				log.DebugFormat("Fingerprint match threshold: {0}", _FingerprintMatchThreshold);
				log.DebugFormat("Matching algorithm: {0}", _applicationFramework.VerificationController.Matcher);
				log.DebugFormat("Prompt for registration: {0}", (_promptForRegistration) ? "yes" : "no");
				log.DebugFormat("PACS server URL: {0}", _serverUrl);
				log.DebugFormat("PACS server port: {0}", _serverPort);
				// The user title and field lines are written only when those values are present.
				if(_userTitle != null)
					log.DebugFormat("User title: {0}", _userTitle.Title);
				if(_userFields != null)
				{
					log.DebugFormat("User fields: {0}", _userFields.Count);
					foreach(IUserField field in _userFields)
						log.DebugFormat("User field: ID={0}, Name={1}, FieldType={2}, Description={3}",
										field.ID, field.Name, field.FieldType, field.Description);
				}
			}
		}

		/// <summary>
		/// Releases the keypad, the scanner, the reader, each blacklist plug-in, the PACS plug-in
		/// and then the PACS controller, in that order. An exception stops the remaining disposals
		/// and is only logged.
		/// </summary>
		public void Dispose()
		{
			try
			{
                if (_keypad != null)
                {
                    _keypad.Dispose();
                }

				if(_fingerScanner != null)
					_fingerScanner.Dispose();

				if(_smartcardReader != null)
					_smartcardReader.Dispose();
	
				if(_blacklistPlugins != null)
					foreach(IBlacklistPlugin plugin in _blacklistPlugins)
						plugin.Dispose();

				if(_pacsPlugin != null)
					_pacsPlugin.Dispose();

				// Needs the framework. Without it this throws after the local devices have already
				// been disposed, and the error is logged by the catch below.
				_applicationFramework.PACSController.Dispose();
			}
			catch(Exception e)
			{
				log.ErrorFormat("An error occurred while disposing the configuration: {0}.", e.Message);
			}
		}
	}
}
