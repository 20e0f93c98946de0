using System;
using System.Collections.Generic;

using Evsator.Application.Framework.Config;
using Evsator.Application.Framework.DoorControl;
using Evsator.Application.Framework.Pacs;
using System.Windows.Forms;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Audit controller creates and manages IAuditSession objects.
    /// </summary>
    public interface IAuditController
    {
        /// <summary>
        /// Represents the path to the active audit log file.
        /// </summary>
        string FileName { get; }

        /// <summary>
        /// Creates a new audit session file to hold transaction data.
        /// </summary>
        /// <returns>A new audit session object</returns>
        IAuditSession Create();

        /// <summary>
        /// Persists the session's transaction data to the active audit file named by FileName.
        /// </summary>
        void Save(IAuditSession session);

        /// <summary>
        /// Performs cleanup of obsolete XML session files.
        /// </summary>
        void Cleanup();

        /// <summary>
        /// Returns a list of all obsolete (archived) audit session files as IAuditSession objects.
        /// </summary>
        /// <returns>IList of IAuditSession objects</returns>
        IList<IAuditSession> SavedAuditSessions { get; }

        /// <summary>
        /// Returns the audit sessions stored in the given file as IAuditSession objects.
        /// </summary>
        /// <returns>IList of IAuditSession objects</returns>
        IList<IAuditSession> Import(String file);

        /// <summary>
        /// Exports a list of all active and archived XML audit sessions to file in a single 
        /// XML file.
        /// </summary>
        void Export(String exportPath);
    }

    /// <summary>
    /// Represents the standard interface for blacklist checks.
    /// </summary>
    public interface IBlacklistController
    {
        /// <summary>
        /// Represents a check operation against a credentials set.
        /// </summary>
        /// <param name="credential">ICardholderCredentials instance giving the ID information.</param>
        /// <param name="interactive">Whether to display progress or conduct a silent check.</param>
        void Verify(ICardholderCredentials credential, bool interactive, IAuditSession session);

        /// <summary>
        /// Provides an operation to refresh the blacklist definitions.
        /// </summary>
        void Update(BlacklistProgress progress);
    }

    /// <summary>
    /// Provides an interface for agnostic capture functionality.
    /// </summary>
    public interface ICaptureController
    {
        /// <summary>
        /// Whether a capture device has been configured; Acquire should not be called while this is
        /// false.
        /// </summary>
        bool IsConfigured { get; }

        /// <summary>
        /// Acquires fingerprints using the PIV instrumented scanner data.
        /// </summary>
        byte[] Acquire(FingerTypes[] fingerTypes, bool showUI);

        /// <summary>
        /// Stops a running acquire operation in progress.
        /// </summary>
        void Stop();
    }

    /// <summary>
    /// Represents a client in the framework client database.
    /// </summary>
    public interface IClient
    {
        /// <summary>
        /// Key for the client in the server database, used by DeleteClient and by the Mpx calls.
        /// </summary>
        string SystemID { get; set; }
        string Description { get; set; }
        IDoorControlOptions DoorControlOptions { get; set; }
        ICollection<IAccessRight> AccessRights { get; }
        ICollection<string> PACS { get; }
        /// <summary>
        /// Time of the client's last configuration sync with the server.
        /// </summary>
        System.DateTime LastSync { get; set; }
    }

    /// <summary>
    /// Subset of the server configuration sent to client stations on sync; members that share a
    /// name with the application configuration carry the same meaning.
    /// </summary>
    public interface IClientConfiguration
    {
        /// <summary>
        /// Determines whether the system will automatically send the audit record to
        /// the server.
        /// </summary>
        bool SendAuditRecordToServer { get; set; }

		/// <summary>
		/// Represents whether the system is configured to prompt the operator for a pin.
		/// </summary>
		bool UsePin { get; set; }
		
		/// <summary>
		/// Whether we should observe the card options elements in the configuration.
		/// </summary>
		ICardOptions CardOptions { get; set; }

        /// <summary>
        /// Returns the TWIC mode setting: Normal or Exempt
        /// </summary>
        int TwicMode { get; set; }

        /// <summary>
        /// Determines whether the system should continue to look up TWIC-derived data in 
        /// PACS space, if TWIC is performed. If this is turned off, then the system will simply
        /// check for links and send an access grant.
        /// </summary>
        bool LookupTwicPersonData { get; set; }

        /// <summary>
        /// Whether person data is required or not for badging operations.
        /// </summary>
        bool RequirePersonData { get; set; }

        /// <summary>
        /// Determines whether the fingerprint image should be verified before sending.
        /// </summary>
        bool VerifyFingerprintImage { get; set; }

        /// <summary>
        /// Represents whether the system is configured to limit the amount of retries on failed
        /// fingerprint matching.
        /// </summary>
        bool LimitFingerprintMatchRetries { get; set; }

        /// <summary>
        /// Represents an amount of retries on failed fingerprint matching
        /// </summary>
        int FingerprintMatchRetries { get; set; }

        /// <summary>
        /// Determines whether the PIV cert should be read from the smart card
        /// and sent to the database as part of registration.
        /// </summary>
        bool ReadPivCert { get; set; }

		/// <summary>
		/// Whether we should observe the certificate handling configuration elements.
		/// </summary>
		bool EnableCertificateHandling { get; set; }

		/// <summary>
		/// Whether the system should account for optional certificates in verification.
		/// </summary>
		bool CheckOptionalCertificates { get; set; }

        /// <summary>
        /// Whether the system should perform extended signature checks during verification.
        /// </summary>
        bool CheckSigningCertificates { get; set; }

        /// <summary>
        /// Determines whether the user should be prompted before sending registration
        /// data to a remote service.
        /// </summary>
        bool PromptForRegistration { get; set; }

        /// <summary>
        /// Gets or sets the door control options
        /// </summary>
        IDoorControlOptions DoorControlOptions { get; set; }

        /// <summary>
        /// Gets the collection of configured Wiegand formats.
        /// </summary>
        ICollection<IReaderFormat> DoorControlFormats { get; }

        /// <summary>
        /// Gets the configured users.
        /// </summary>
        ICollection<IUser> Users { get; }

        /// <summary>
        /// Gets the custom fields for the client.
        /// </summary>
        ICollection<IUserField> UserFields { get; set; }

        /// <summary>
        /// Represents the configured blacklist plugins for use with the SDK.
        /// </summary>
        ICollection<IBlacklistPluginConfiguration> ConfiguredBlacklistPlugins { get; set; }

        /// <summary>
        /// Gets the configured blacklist configuration objects.
        /// </summary>
        ICollection<Pair> BlacklistConfigurationObjects { get; set; }

        /// <summary>
        /// Gets the card templates for use on-screen at registration.
        /// </summary>
		ICollection<Pair> CardTemplates { get; set; }
        /// <summary>
        /// Gets access rights for use on-screen at registration.
        /// </summary>
        ICollection<IAccessRight> AccessRights { get; set; }
 
		/// <summary>
		/// Specifies whether to send LOGs.
		/// </summary>
        bool SendLogs { get; set; }

		/// <summary>
		/// Specifies whether to send files.
		/// </summary>
        bool SendFiles { get; set; }

		/// <summary>
		/// Specifies relative paths to send to client.
		/// </summary>
		IList<String> Directories { get; set; }

		/// <summary>
		/// Logic to be used when looking up a cardholders rendered user-title in the PACS;
		/// gives the client a way of fitting its specific format with corporate policy logic.
		/// </summary>
		IUserTitle UserTitle { get; set; }

        /// <summary>
        /// Persists this client configuration locally.
        /// </summary>
        void Save();
    }

    /// <summary>
    /// Represents an instance of a configured peripheral.
    /// </summary>
    public interface IConfiguredDevice
    {
        /// <summary>
        /// Display name of the peripheral.
        /// </summary>
        string Name { get; set; }
        string Description { get; set; }
        /// <summary>
        /// Path to the assembly holding the device implementation, handed to the plugin loader.
        /// </summary>
        string AssemblyPath { get; set; }

        /// <summary>
        /// Checks whether the configured device can be used; returns false when it cannot.
        /// </summary>
        bool Verify();
    }

	/// <summary>
	/// Represents the interface for the underlying framework controller to the application.
	/// </summary>
	public interface IFrameworkController : ISmartcardProgress
    {
        /// <summary>
        /// Runs a session of the framework based on preconfigured assembly settings. This
        /// method runs on an independent thread controlled by the library.
        /// </summary>
        void Start(IFrameworkProgress progressIndicator, bool fingerprintEnrollment,
                   System.Windows.Forms.Form mainForm);

        /// <summary>
        /// Stops the running operation before the next check of its StopRequested condition.
        /// If this is called in the middle of a read, the process will not respond to a stop
        /// condition until it completes the current smart card read operation.
        /// </summary>
        void Stop();

        /// <summary>
        /// Stops the running operation in all cases.
        /// </summary>
        void ForceStop();
		
		/// <summary>
		/// Represents whether a successful read has occurred.
		/// </summary>
		bool IsCardInserted { get; }
		
		/// <summary>
		/// Returns whether a stop has been requested.
		/// </summary>
		bool StopRequested { get; }
		
		/// <summary>
		/// Represents whether the controller has stopped.
		/// </summary>
		bool Stopped { get; }

        /// <summary>
        /// Represents whether the controller is currently running an operation.
        /// </summary>
        bool IsRunning { get; }

        /// <summary>
        /// Represents whether it is beleived that the operation is
        /// safe to stop.
        /// </summary>
        bool CanBeStoppedNow { get; }

    }

	/// <summary>
	/// Basic progress notification interface to determine status and output from the framework.
	/// </summary>
	public interface IFrameworkProgress
	{
		/// <summary>
		/// Informs the caller of the current operation and returns whether it should continue.
		/// </summary>
		/// <param name="args">Progress information for the current operation</param>
		/// <returns>Whether to continue</returns>
		FrameworkProgressArgs Progress(FrameworkProgressArgs args);
	}

    /// <summary>
    /// Represents the controller interface for ID publish licensing.
    /// </summary>
    public interface IIdPublishLicenseController
    {
        /// <summary>
        /// Setting the key does not persist it; call Save afterwards.
        /// </summary>
        string LicenseKey { get; set; }
        int LicensedRegistrations { get; }
        void Save();
    }

    /// <summary>
    /// Platform with internal members for framework use; it is disposable, so the owner must
    /// dispose it when finished.
    /// </summary>
    public interface IInternalPlatform : IPlatform, IDisposable
    {
        /// <summary>
        /// Returns a unique hardware identifier specific to the device on which
        /// the system is running.
        /// </summary>
        string MachineID { get; }

        /// <summary>
        /// Provides a public accessor to the internal fingerprint scanner configuration object for this context.
        /// </summary>
        FingerprintScannerConfiguration FingerprintScannerConfig { get; }

        /// <summary>
        /// Represents the active verification controller for this instance. This property
        /// may be null - access permissions are the responsibility of the implementation.
        /// </summary>
        IVerificationController VerificationController { get; }

        /// <summary>
        /// Performs necessary setup to get the platform ready for use based on its
        /// current configuration.
        /// </summary>
        void Initialize();
    }

    /// <summary>
    /// Configuration for Javelin panels and PAM, loaded from its own file rather than from the main
    /// configuration.
    /// </summary>
    public interface IJavelinConfiguration
    {
        /// <summary>
        /// Represents all the user defined groups
        /// </summary>
        IList<String> Groups { get; set; }

        /// <summary>
        /// Specifies the web service address.
        /// </summary>
        String PamPacsServiceAddress { get; set; }

        /// <summary>
        /// Specifies the state machine the panel will use when pam.pacs_service_address is set.
        /// </summary>
        String PamPacsStateMachine { get; set; }

        /// <summary>
        /// On invalid read, this is the ID to send to PACS
        /// </summary>
        String PamPreConfiguredInvalidCardId { get; set; }

        /// <summary>
        /// On invalid read, this flags whether PAM will send sendPreConfiguredInvalidCardId or ID0
        /// </summary>
        bool PamSendPreConfiguredInvalidCardId { get; set; }

        /// <summary>
        /// Specifies whether the readers connected to a panel will operate in True TWIC Mode.
        /// </summary>
        bool PamTwicOnlyMode { get; set; }

        /// <summary>
        /// Gets or sets the available panels.
        /// </summary>
        IList<IJavelinPanel> Panels { get; set; }

        /// <summary>
        /// Gets or sets the configured SCVP servers.
        /// </summary>
        IList<IJavelinScvp> ScvpServers { get; set; }

        /// <summary>
        /// Represents the value of the SCVP fallback setting.
        /// </summary>
        bool UseScvpFallback { get; set; }
    }

    /// <summary>
    /// Settings for one panel; the read-only members reflect state reported by the panel rather
    /// than stored settings.
    /// </summary>
    public interface IJavelinPanel
    {
        int CacheGracePeriod { get; set; }
        int CacheTtl { get; set; }
        int CardCacheSize { get; set; }
        bool Debug { get; set; }
        string Description { get; set; }
        int EventLogBufferSize { get; set; }
        /// <summary>
        /// Firmware version reported by the panel, compared when IsNewFirmwareAvailable is worked
        /// out.
        /// </summary>
        Version FirmwareVersion { get; }
        string Group { get; set; }
        string IP { get; set; }
        bool IsConfigured { get; }
        bool IsNewFirmwareAvailable { get; }
        bool IsOnline { get; }
        bool IsUpdatePending { get; }
        DateTime LastActivityTimestamp { get; }
        int JavNetPort { get; set; }
        bool JavNetRemoteEnabled { get; set; }
        bool JavNetSslEnabled { get; set; }
        DateTime LastModified { get; set; }
        int LicenseCheckTimeout { get; set; }
        int LicensedReaders { get; set; }
        String LogPath { get; }
        String Pacs { get; set; }
        long PamDegradedModeTimeout { get; set; }
        long PamDegradedModeTimeoutTwic { get; set; }
        String PamFirmwareVersion { get; }
        String PamGateway { get; set; }
        /// <summary>
        /// Lock ID the server uses to address this panel in PamRequestDiagnosticLog,
        /// PamInitiateFirmwareUpdate and PamGetInfo.
        /// </summary>
        uint PamLockId { get; set; }
        String PamNetmask { get; set; }
        long PamPacsServiceSilenceInterval { get; set; }
        long PamPacsServiceTimeout { get; set; }
        long PamPanelTimeout { get; set; }
        /// <summary>
        /// Ushort, so the port is limited to the range 0 to 65535.
        /// </summary>
        ushort PamPortNumber { get; set; }
        bool PamPowerFailEnabled { get; set; }
        bool PamPowerFailNormallyOpen { get; set; }
        bool PamSendWiegandOutput { get; set; }
        String PamStatusPath { get; }
        DateTime PamStatusWriteTime { get; }
        bool PamTamperEnabled { get; set; }
        bool PamTamperNormallyOpen { get; set; }
        DateTime PamWiegandTimestamp { get; set; }
        int PingInterval { get; set; }
        /// <summary>
        /// Readers attached to this panel.
        /// </summary>
        List<IJavelinReader> Readers { get; set; }
        PamState State { get; }
        PanelType Type { get; set; }
        bool UsePacsCardID { get; set; }
        /// <summary>
        /// Output format applied to FASC-N identifiers sent from this panel.
        /// </summary>
        Int32 FascNOutputFormat { get; set; }
        Int32 UuidGuidOutputFormat { get; set; }
        int WiegandFormat { get; set; }
        /// <summary>
        /// Format used to send entered PINs over Wiegand.
        /// </summary>
        Source.WiegandPINFormat PINOutputFormat { get; set; }
    }

    /// <summary>
    /// Settings for one reader on a panel.
    /// </summary>
    public interface IJavelinReader
    {
        AuthenticationType AuthenticationType { get; set; }
        String Description { get; set; }
        bool Enabled { get; set; }
        String ID { get; }
        /// <summary>
        /// ID of the assurance profile the reader applies when UseAssuranceProfiles is set; it must
        /// match an IAssuranceProfile ID.
        /// </summary>
        int AssuranceProfile { get; set; }
        String NetworkAddress { get; set; }
        int WiegandPortNumber { get; set; }
        int ComTimeout { get; set; }
        int AccessDeniedTimeout { get; set; }
        /// <summary>
        /// Serial line settings for the reader; they must match what the reader itself expects.
        /// </summary>
        Int32 RS485PortNumber { get; set; }
        Int32 DefaultBaudRate { get; set; }
        Int32 MaxBaudRate { get; set; }
        Int32 DataBits { get; set; }
        Int32 StopBits { get; set; }
        Int32 Parity { get; set; }
        bool PamEnableOSDP { get; set; }
        bool PamDenyAccessInDegradedMode { get; set; }
        bool PamLegacyCardDataPassThrough { get; set; }
        PamReaderModel PamReaderModel { get; set; }
        /// <summary>
        /// Stored as a long to match the other PAM time fields.
        /// </summary>
        long PamTriggerDuration { get; set; }
        bool PamTriggerValidCardRelay { get; set; }
        bool PamTriggerValidCardRelayInDegradedMode { get; set; }
        bool PamTriggerInvalidCardRelay { get; set; }
        bool PamTriggerInvalidCardRelayInDegradedMode { get; set; }
        bool UseAssuranceProfiles { get; set; }
        /// <summary>
        /// Timestamp used to tell whether the reader's stored profile is older than the current
        /// profile.
        /// </summary>
        DateTime AssuranceProfileLastModified { get; set; }
        bool DetectTamperState { get; set; }
        bool IgnoreCardReadsWhileInTamperState { get; set; }
    }

    /// <summary>
    /// Represents an SCVP configuration for Javelin readers.
    /// </summary>
    public interface IJavelinScvp
    {
        /// <summary>
        /// Disabled servers are kept in the list but are not queried.
        /// </summary>
        bool Enabled { get; set; }
        string Url { get; set; }
        bool VerifyReplySignature { get; set; }
    }

    /// <summary>
    /// Represents a service that manages server keys.
    /// </summary>
    public interface IKeyManager
    {
        /// <summary>
        /// Returns the path to the server key files.
        /// </summary>
        string KeyPath { get; }

        /// <summary>
        /// Determines whether the system has a valid key or not.
        /// </summary>
        bool HasServerKey { get; }

        /// <summary>
        /// Public key content for Belrodor
        /// </summary>
        byte[] PubKey { get; set; }

        /// <summary>
        /// Checks the remote service for a valid server key.
        /// </summary>
        /// <param name="ip">IP address to check</param>
        /// <param name="port">Port on which the service is running</param>
        void CheckServerConnection(String ip, String port);
    }

    /// <summary>
    /// Tells the UI whether the keypad has a clear key and whether it accepts digits only.
    /// </summary>
    public interface IKeypadConfiguration : IConfiguredDevice
    {
        bool HasClearKey { get; set; }
        bool HasNumbersOnly { get; set; }
    }

    public interface IKeypadDevice : IDisposable
    {
        /// <summary>
        /// Reads a PIN between the minimum and maximum length, shown modal to the parent form.
        /// </summary>
        string Acquire(int minimumLength, int maximumLength, Form parent);

        /// <summary>
        /// Aborts a running Acquire.
        /// </summary>
        void Cancel();
    }

    /// <summary>
	/// Interface to retrieve multiple pac cards for the System Generic Framework
	/// </summary>
	public interface IMpxLicenseController
    {
        /// <summary>
        /// Setting the key does not persist it; call Save afterwards.
        /// </summary>
        string LicenseKey { get; set; }
        /// <summary>
        /// Number of PACS the license allows.
        /// </summary>
        int LicensedPacses { get; }
        void Save();
    }

    /// <summary>
    /// Represents the controller interface for the PACS agnostic side of frameworks.
    /// </summary>
    public interface IPACSController : IDisposable
    {
        /// <summary>
        /// Adds the designated credentials to the PACS.
        /// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="credentials">Registration impt</param>
        void Register(string pacsId, IRegistration credentials);
            
        /// <summary>
        /// Deactivates the credential with the specified ID
        /// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="id">Primary ID field to deactivate</param>
        void DeactivateCredential(string pacsId, string id);

        /// <summary>
        /// Activates the credential with the specified ID
        /// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="id">Primary ID field to activate</param>
        void ActivateCredential(string pacsId, string id);
		 
        /// <summary>
        /// Disables a credential in the PACS only.
        /// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="id">Primary ID field</param>
        void DeactivateCredentialPACSOnly(string pacsId, string id);

        /// <summary>
        /// Enables a credential.
        /// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="id">Primary ID field</param>
        void ActivateCredentialPACSOnly(string pacsId, string id);
		 
		/// <summary>
		/// Reflecting updates to access rights; add access right if it does not already exist on the card.
		/// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
		/// <param name="id">Primary ID field</param>
		/// <param name="data">Registration impt</param>
		void AddAccessRight(string pacsId, string id, IRegistration data);

		/// <summary>
		/// Reflecting updates to access rights; remove access right if it exists on the card.
		/// </summary>
        /// <param name="pacsId">Internal name of PACS</param>
        /// <param name="id">Primary ID field</param>
		/// <param name="data">Registration impt</param>
		void RemoveAccessRight(string pacsId, string id, IRegistration data);

        /// <summary>
        /// Reads the card's status from the named PACS.
        /// </summary>
        PacsCardStatuses GetCardStatus(string pacsId, string id);
		 
		/// <summary>
		/// Sends an event to the specified PACS.
		/// </summary>
        void SendEvent(string pacsId, ISendEventContext context);

		/// <summary>
		/// Callback-enabled imports.
		/// </summary>
		/// <param name="importAccessRight"></param>
        void ImportAccessRights(string pacsId, ImportAccessRightCB importAccessRight);

		/// <summary>
		/// Callback-enabled imports.
		/// </summary>
		/// <param name="importCredential"></param>
		/// <param name="lastImport"></param>
        void ImportCredentials(string pacsId, ImportCredentialCB importCredential, DateTime lastImport);

		/// <summary>
		/// Represents if/when multiple-pacs are being controlled by this device.
		/// </summary>
		bool IsMultiPACS { get; }

		/// <summary>
		/// PACS name, internally, for registry references. VERY IMPORTANT this not change in future releases.
		/// </summary>
		string InternalName { get; }

        /// <summary>
        /// Provides a description for the specified plugin. Used during
        /// cardholder sync for special server configurations.
        /// </summary>
        /// <param name="id">Internal name of the plugin</param>
        /// <returns></returns>
        string GetPluginDescription(string id);

        /// <summary>
        /// Plugins that are configured, keyed by internal name.
        /// </summary>
        Dictionary<string, IPACSPlugin> ConfiguredPlugins { get; }

        /// <summary>
        /// Every plugin loaded, whether or not it is configured.
        /// </summary>
        List<IPACSPlugin> AllPlugins { get; }
    }

    /// <summary>
    /// Stored entry for a PACS plugin; InternalName is the key used for plugin lookups.
    /// </summary>
    public interface IPACSPluginConfig
    {
        bool Enabled { get; }
        string Description { get; }
        string GUID { get; }
        string InternalName { get; }
        string TemplateFile { get; }
        /// <summary>
        /// Whether badge status changes are pushed to this PACS.
        /// </summary>
        bool UpdateBadgeStatus { get; }
    }

    /// <summary>
	/// Represents the generic interface for plugins to be loaded by the framework.
	/// </summary>
	public interface IPluginLoader : IDisposable
	{
		/// <summary>
		/// Attempts to load and instantiate all pieces necessary from the assembly.
		/// This exception may contain a ReflectionLoaderException, keep that in mind
		/// when handling returned exceptions.
		/// </summary>
        /// <param name="assemblyPath">Full path to assembly.</param>
		T Load<T>(String assemblyPath);
	}

    /// <summary>
    /// The remote communications interface provides a DML-agnostic mechanism
    /// by which clients and servers may interact over the network.
    /// </summary>
    public interface IRemoteCommunications
    {
        /// <summary>
        /// Determines if an update is available and returns its version number.
        /// </summary>
        /// <param name="progress">Worker thread state tracker</param>
        /// <returns>The new version number if it is available, otherwise an empty string</returns>
        String CheckSoftwareUpdates(CommunicationsProgress progress);

        /// <summary>
        /// Requests the updated configuration from the remote service.
        /// </summary>
        /// <param name="progress">Worker thread state tracker</param>
        void UpdateConfiguration(CommunicationsProgress progress);

        /// <summary>
        /// Sends a set of ICardholderCredentials elements to the server.
        /// </summary>
        /// <param name="credentials">Credential instance to funnel through the remote service.</param>
        void SubmitCredentials(ICardholderCredentials credentials);

        /// <summary>
        /// Suspends the specified credential on all PACS.
        /// </summary>
        /// <param name="cardIdentifier">Identifier for the card to suspend.</param>
        void SuspendCredential(string cardIdentifier);

        /// <summary>
        /// Sends a suspend request to update local PACS badge record status ONLY, without revoking the credential
        /// in the DB ("soft suspend").  This allows for tracking of suspend events that are leading indicators for an
        /// impending temporary suspend in the DB.  These events, once accrued on the local badge, will be uploaded
        /// in the normal way.  These suspend events will not be displayed in the Web UI, but are still being collected
        /// for analysis purposes. 
        /// </summary>
        /// <param name="pacsId"></param>
        /// <param name="cardIdentifier"></param>
        void SuspendCredentialPACSOnly(string pacsId, string cardIdentifier);


        /// <summary>
        /// Sends a soft unsuspend request to update local PACS badge record status ONLY, without changing the credential
        /// status in the DB ("soft unsuspend").  This allows for tracking of unsuspend events that can be analyzed
        /// with respect to the blacklist update workflows without affecting said workflows.
        /// </summary>
        /// <param name="pacsId"></param>
        /// <param name="cardIdentifier"></param>
        void UnsuspendCredentialPACSOnly(string pacsId, string cardIdentifier);


		/// <summary>
		/// Requests server validation of a set of credentials.
		/// </summary>
        void ValidateCredentials(ICardholderCredentials credentials);

        /// <summary>
        /// Requests the server to validate a configuration before setting it. If will silently fail if
        /// server configuration is disabled, allowing local configuration changes. Otherwise, a valid server
        /// configuration is required before submitting a new local setting.
        /// </summary>
        /// <param name="assemblyName">Source assembly for which the configuration is for, used as a key.</param>
        /// <param name="configData">Configuration data to validate.</param>
        void ValidateConfiguration(string assemblyName, IConfigData configData);

        /// <summary>
        /// Tests a set of credential DB parameters using the specified provider
        /// and connection string
        /// </summary>
        /// <param name="provider">Database provider</param>
        /// <param name="connectionString">Database connection string</param>
        /// <returns></returns>
        void TestCredentialDbParameters(string provider, string connectionString, string reportsConnectionString);

        /// <summary>
        /// Performs handshake with remote instance which establishes a connection string for this endpoint
        /// </summary>
        void PerformHandshake();

        /// <summary>
        /// Uploads audit session data to the remote server.
        /// </summary>
        void UploadAuditSessions(IList<IAuditSession> sessions, CommunicationsProgress progress);

        /// <summary>
        /// Executes a select query against the remote service. May cause exceptions if the
        /// query is invalid. Only supports I-report type queries.
        /// </summary>
        void PerformQuery(String query, out IList<IList<object>> results, out IList<string> columnNames);

        /// <summary>
        /// Gets the PAM diagnostic log activity from the database. Does not return the log itself, but
        /// uses the PAM Status queue for this purpose.
        /// </summary>
        /// <param name="pamIds">List of PAM IDs to query for.</param>
        /// <param name="results"></param>
        /// <param name="columnNames"></param>
        void GetPamActivity(IList<String> pamIds, out IList<IList<Object>> results, out IList<string> columnNames);

        /// <summary>
        /// Performs server lookup on cardholder person data from the configured cardholder DB.
        /// </summary>
        /// <param name="cardId"></param>
        /// <param name="customFields">The custom fields retrieved from database</param>
        IPersonData RetrievePersonData(string cardId, out ICollection<IAccessRightAssignment> accessRights, out ICollection<ICustomField> customFields);

        /// <summary>
        /// Retrieves the SDK access rights (in raw format) from Javelin DB.
        /// </summary>
        /// <param name="pacsId"></param>
        /// <returns></returns>
        ICollection<IAccessRight> RetrieveAccessRights(string pacsId);

        /// <summary>
        /// Saves TWIC privacy keys, keyed by card identifier, in one call.
        /// </summary>
        void SaveMultipleTpks(IDictionary<String, ITwicPrivacyKey> tpks);

        /// <summary>
        /// Retrieves a record database from the remote system.
        /// </summary>
        /// <param name="lastSync"></param>
        /// <param name="dbFile"></param>
        /// <param name="changesDbFile"></param>
        /// <param name="progress"></param>
        DateTime RetrieveCacheDatabase(DateTime lastSync, string dbFile, string changesDbFile, CommunicationsProgress progress);

        /// <summary>
        /// Receives the registered client listing from the server.
        /// </summary>
        /// <returns></returns>
        ICollection<IClient> RetrieveClients();

        /// <summary>
        /// Adds a client to the server's configuration database
        /// </summary>
        /// <param name="client"></param>
        void AddClient(IClient client);

        /// <summary>
        /// Deletes a client from the server configuration
        /// </summary>
        /// <param name="systemId"></param>
        void DeleteClient(String systemId);

        /// <summary>
        /// Retrieves the public key from the server.
        /// </summary>
        /// <param name="systemId"></param>
        /// <returns></returns>
        byte[] GetServerKey(String systemId);

        /// <summary>
        /// Submits credentials that have been encrypted with the server's key to the server.
        /// </summary>
        /// <param name="systemId"></param>
        /// <param name="encryptedCredentials"></param>
        /// <param name="encryptedSecretKey"></param>
        bool SubmitEncryptedCredentials(string systemId, byte[] encryptedCredentials, byte[] encryptedSecretKey, CommunicationsProgress progress);

        /// <summary>
        /// Gets the PACS card identifier for the specified PIV card identifier.
        /// </summary>
        /// <param name="cardId"></param>
        /// <returns></returns>
        string GetPacsCardId(string cardId);

        /// <summary>
        /// Gets the card authentication certificate
        /// </summary>
        /// <returns></returns>
        List<ICertificate> GetCertificates(string cardId);

        /// <summary>
        /// Returns the cardholder photo bytes for the card.
        /// </summary>
        byte[] GetPhoto(string cardId);

        /// <summary>
        /// Finds all cards matching a specified criteria.
        /// </summary>
        /// <param name="search">Search criteria.</param>
        /// <returns>A list of cards that match the search criteria.</returns>
        IList<ICardholderCredentials> FindCard(string search);

        /// <summary>
        /// Deletes the row with the id; deactivates in all PACS as well.
        /// </summary>
        /// <param name="id">Row to delete from the configured DB</param>
        /// <param name="pacsId">Set to null to revoke access on all PACS; otherwise only deactivate on specified PACS</param>
        /// <param name="physicalDelete">To physically remove the row from the DB</param>
        void RemoveCard(long id, string pacsId, bool physicalDelete);

        /// <summary>
        /// Gets the status for the card.
        /// </summary>
        /// <param name="pacsId">Set to null to grant access on all PACS; otherwise only grant to specified PACS</param>
        /// <param name="cardId">Card Id</param>
        /// <returns></returns>
        Status GetPACSCardStatus(string pacsId, string cardId);

        /// <summary>
        /// Validates the card in the Cardholder DB, as well as all PACS, and re-activates in a
        /// multi-pac configuration.
        /// </summary>
        /// <param name="cardId">Card Id</param>
        void ValidateCard(string cardId);

        /// <summary>
        /// Schedules an execution of the current certificate manager. May not physically run
        /// depending on the timing.
        /// </summary>
        void RunCertificateManager();

        /// <summary>
        /// Asks the server to run a PACS data import.
        /// </summary>
        void RunDataImport();

        /// <summary>
        /// Asks the server to run the blacklist updater.
        /// </summary>
        void RunBlacklistUpdater();

        /// <returns>Client configuration with relevant user title and custom fields</returns>
        IClientConfiguration GetUserFields();

        /// <summary>
        /// Creates a task to run the person data import routine.
        /// </summary>
        /// <param name="dbProvider"></param>
        /// <param name="connectionString"></param>
        /// <param name="pacsIds"></param>
        void ImportCredentialDatabase(string dbProvider, string connectionString, List<string> pacsIds);

        /// <summary>
        /// Gets the record counts of all cards in the database.
        /// </summary>
        /// <returns></returns>
        Dictionary<string, int> GetCardRecordCounts();

        /// <summary>
        /// Registers cards from the source PACS again in each destination PACS.
        /// </summary>
        void ReRegister(List<string> sourcePacses, List<string> destinationPacses);

        /// <summary>
        /// Registers a single card again in each destination PACS.
        /// </summary>
        void ReRegister(string cardId, List<string> destinationPacses);

        /// <summary>
        /// PAM calls address the panel by PamLockId.
        /// </summary>
        void PamRequestDiagnosticLog(int pamLockId);

        void PamInitiateFirmwareUpdate(int pamLockId);
        
        string PamGetInfo(int pamLockId);

        /// <summary>
        /// Saves the PAM encryption key derived from the password.
        /// </summary>
        void PamSaveAesKey(string password);

        /// <summary>
        /// Mpx calls act on behalf of the client named by its system ID.
        /// </summary>
        IList<IUserField> MpxGetUserFields(string clientSystemId);

        IList<IAccessRight> MpxGetAccessRights(string clientSystemId);

        void MpxSubmitCredentials(ICardholderCredentials credentials, string clientSystemId);

        void MpxUploadAuditSessions(IList<IAuditSession> sessions, string clientSystemId);

        void MpxSaveMultipleTpks(IDictionary<String, ITwicPrivacyKey> tpks, string clientSystemId);
    }

	/// <summary>
	/// Configured SDK or ID publish client, matched by IP address.
	/// </summary>
	public interface ISdkClient
	{
		string IPAddress { get; set; }

		string Description { get; set; }

		/// <summary>
		/// Assurance profile ID applied to requests from this client.
		/// </summary>
		int AssuranceProfile { get; set; }

		bool IsJavelin { get; set; }

		/// <summary>
		/// Number of readers this client uses; it counts toward the SDK license.
		/// </summary>
		int Readers { get; set; }

		/// <summary>
		/// String of PAC Systems that the SDK client is registered with, i.e. "TORVODOR VELOCITY | LENEL ONGUARD | HONEYWELL PW6000"
		/// </summary>
		string PACS { get; set; }

        /// <summary>
        /// Represents the output format for the PIV with Wiegand output.
        /// </summary>
        string PivWiegandFormat { get; set; }

        /// <summary>
        /// Output format for UUID reads, the counterpart of PivWiegandFormat.
        /// </summary>
        string UuidWiegandFormat { get; set; }

		/// <summary>
		/// Delay applied before passage output; unsigned, so it cannot be negative.
		/// </summary>
		uint PassageDelay { get; set; }

		bool PassageEnabled { get; set; }

		bool PassageEncryptionEnabled { get; set; }

		/// <summary>
		/// Key used when PassageEncryptionEnabled is set.
		/// </summary>
		string PassageEncryptionKey { get; set; }

        /// <summary>
        /// IP Address of the Passage specified for data pass through when used
        /// in conjunction with Javelin Readers
        /// </summary>
        string PassageIPAddress { get; set; }

		/// <summary>
		/// Port used by the SDK client to which Javelin Readers will send data.
		/// </summary>
		ushort PassagePort { get; set; }

	}

    /// <summary>
    /// Represents the controller interface for SDK licensing subsystem
    /// </summary>
    public interface ISdkLicenseController
    {
        /// <summary>
        /// Setting the key does not persist it; call Save afterwards.
        /// </summary>
        string LicenseKey { get; set; }
        /// <summary>
        /// Licensed counts; ushort limits each count to 65535.
        /// </summary>
        ushort LicensedPips { get; }
        ushort LicensedClients { get; }
        void Save();
    }

    /// <summary>
    /// Represents a user of the system, whether an administrator or an operator.
    /// </summary>
    public interface IUser
    {
        /// <summary>
        /// Represents the user ID used by the person to identify themselves on login.
        /// </summary>
        string UserId { get; set; }

		/// <summary>
		/// Represents the password used by the person to authenticate.
		/// </summary>
		string Password { get; set; }

        /// <summary>
        /// Represents the full name of the user.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Represents the description of the user's identity.
        /// </summary>
        string Description { get; set; }

        /// <summary>
        /// Represents the system role for this user.
        /// </summary>
        UserRole Role { get; set; }

        /// <summary>
        /// If set to true, represents login was completed using SSO
        /// </summary>
        bool IsSso { get; set; }

        /// <summary>
        /// Stores default fingerprints for this user at registration.
        /// </summary>
        ICollection<byte[]> Fingerprints { get; set; }

		/// <summary>
		/// Whether to display the find card widget for this user.
		/// </summary>
		bool PIVCheck { get; set; }
        
		/// <summary>
		/// Whether to display the find credential widget for this user.
		/// </summary>
		bool OMNICheck { get; set; }

        /// <summary>
        /// Has this user been added by the Client or not?
        /// </summary>
        bool AddedOnClient { get; set; }

        /// <summary>
        /// Denotes the last modified date of this configuration instance.
        /// </summary>
        DateTime LastModified { get; set; }
    }

    /// <summary>
	/// Represents the contract for verification controllers in this framework.
	/// </summary>
	public interface IVerificationController
    {
        #region Methods
        /// <summary>
        /// Authenticates a set of credentials based on a preset assurance profile.
        /// </summary>
        /// <param name="credentials">A set of credentials to be authenticated</param>
        /// <param name="fingerprint">If present, is tested against credentials in the fingerprint fringe field, otherwise this is ignored.</param>
        void Authenticate(ICardholderCredentials credentials, byte[] fingerprint, IAuditSession session);

        /// <summary>
        /// Returns a partner string which can be used during cryptographic encoding/decoding. This
        /// could be anything from an address portion of the own network interface to a simple GUID.
        /// </summary>
        string ComputerID { get; }

        /// <summary>
        /// Represents a company of other identification string describing the person or entity which
        /// owns the local workstation on which the framework is currently running.
        /// </summary>
        String CustomerID { get; set; }
        
        /// <summary>
        /// Represents the text license key which authenticates the system.
        /// </summary>
        string LicenseString { get; set; }

        /// <summary>
        /// Represents whether the verification controller has a loaded license.
        /// </summary>
        bool ValidLicense { get; }

        /// <summary>
        /// Name of the fingerprint matcher in use.
        /// </summary>
        string Matcher { get; }
        /// <summary>
        /// Whether the matcher requires LicenseString to be set before use.
        /// </summary>
        bool NeedsLicense { get; }
        /// <summary>
        /// Threshold used when FingerprintMatchThreshold is not set.
        /// </summary>
        int DefaultThreshold { get; }

        #endregion Properties
    }
}
