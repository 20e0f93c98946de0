using System;
using System.Collections.Generic;
using Evsator.Application.Framework.Interfaces;
using Evsator.Application.Framework;
using Evsator.Application.Framework.DoorControl;

using Evsator.Application.Framework.Config;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// Represents a standardized configuration object for the Belrodor system.
	/// </summary>
	public interface IApplicationConfiguration : IConfigurationSerializer
	{
        #region Properties
        /// <summary>
        /// Represents the FIPS assurance profiles for PIV authentication.
        /// </summary>
        IList<IAssuranceProfile> AssuranceProfiles { get; set; }

        /// <summary>
        /// Gets a filtered list of assurance profiles, only including PAM profiles if PAM support is enabled.
        /// </summary>
        IList<IAssuranceProfile> FilteredAssuranceProfiles { get; }

        /// <summary>
        /// Specifies whether the application should use the FASC-N unique cardholder
        /// identifier as its card ID for a federal PIV card.
        /// </summary>
        bool UseFascNAsFederalPivICardID { get; set; }

        /// <summary>
        /// Determines whether or not new clients will automatically be added by the server.
        /// </summary>
        bool AutoAddClients { get; set; }

        /// <summary>
        /// Determines whether the blacklist updater plugin should be executed using
        /// a schedule.
        /// </summary>
        bool RunBlacklistUpdater { get; set; }

        /// <summary>
        /// Represents the interval at which the blacklist updater will
        /// execute if RunBlacklistUpdater is true.
        /// </summary>
        int BlacklistUpdaterInterval { get; set; }

        /// <summary>
        /// Determines whether the SDK should check that the PIV card is registered in
        /// the blacklist databases.
        /// </summary>
        bool CheckBlacklistsRegistration { get; set; }

		/// <summary>
		/// Gets the user for which the application config is active.
		/// </summary>
        string UserId { get; set; }

        /// <summary>
        /// Gets the name of the current user.
        /// </summary>
        string UserName { get; }

		/// <summary>
		/// Gets the current role for the user.
		/// </summary>
		UserRole Role { get; }

        /// <summary>
        /// Represents whether the system is configured to prompt the operator for a pin.
        /// </summary>
        bool UsePin { get; set; }
        
		/// <summary>
		/// Card options pushed to clients on sync; the client configuration carries the same
		/// member, so both must stay in step.
		/// </summary>
		ICardOptions CardOptions { get; set; }

        /// <summary>
        /// Returns the TWIC mode setting: Normal or Exempt
        /// </summary>
        int TwicMode { get; set; }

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
        /// Represents the fingerprint match threshold to be used by the system.
        /// </summary>
        float FingerprintMatchThreshold { get; set; }

        /// <summary>
        /// Returns the host for the remote service.
        /// </summary>
        string ServerUrl { get; set; }

        /// <summary>
        /// Represents the port on which the communications will run.
        /// </summary>
        int ServerPort { get; set; }

        /// <summary>
        /// Whether to use SSL for communications.
        /// </summary>
        bool UseSsl { get; set; }
      
        /// <summary>
        /// Represents the client certificate for SSL.
        /// </summary>
        string SslCertificate { get; set; }

        /// <summary>
        /// Represents the password for the SSL certificate.
        /// </summary>
        string SslPassword { get; set; }

        /// <summary>
        /// Whether to enable access to the MPX Server - If its disabled, normal SDK access is enabled.
        /// </summary>
        bool EnableMpxServer { get; set; }

        /// <summary>
        /// Returns the host for the MPX remote service.
        /// </summary>
        string MpxServerUrl { get; set; }

        /// <summary>
        /// Represents the port on which the MPX communications will run.
        /// </summary>
        int MpxServerPort { get; set; }

        /// <summary>
        /// Denotes the type of the database being used for credentials.
        /// </summary>
        string DataStorageProvider { get; set; }

        /// <summary>
        /// Represents the connection string to the database being used to
        /// store the data.
        /// </summary>
        string ConnectionString { get; set; }

        /// <summary>
        /// Represents the connection string to the database used for
        /// reading entries for reports
        /// </summary>
        string ReportsConnectionString { get; set; }

        /// <summary>
        /// Whether or not to encrypt cardholder credentials database.
        /// </summary>
        bool EncryptCredentialDb { get; set; }

        /// <summary>
        /// Whether fingerprint templates should be stored in the credentials database.
        /// </summary>
        bool StoreBiometrics { get; set; }

        /// <summary>
        /// Whether to record the fingerprint images.
        /// </summary>
        bool CaptureFingerprintImage { get; set; }

        /// <summary>
        /// Whether to perform verification for the fingerprint images.
        /// </summary>
        bool VerifyFingerprintImage { get; set; }

        /// <summary>
        /// Whether we should observe the certificate handling configuration elements.
        /// </summary>
        bool EnableCertificateHandling { get; set; }

        /// <summary>
        /// Whether the system should account for optional certificates in verification.
        /// </summary>
        bool CheckOptionalCertificates { get; set; }

        /// <summary>
        /// Determines whether the user should be prompted before sending registration
        /// data to a remote service.
        /// </summary>
        bool PromptForRegistration { get; set; }

        /// <summary>
        /// Whether the system is set up to enforce online access, offline
        /// access, or to check first.
        /// </summary>
        OnlineMode OnlineMode { get; set; }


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
        /// Determines whether the system will automatically send the audit record to
        /// the server.
        /// </summary>
        bool SendAuditRecordToServer { get; set; }

        /// <summary>
        /// Folder containing the offline component data.
        /// </summary>
        string OfflineFolder { get; }

        /// <summary>
        /// Represents the path to saved configurations, logs, and security framework elements.
        /// </summary>
        string DataDirectory { get; set; }

        /// <summary>
        /// Returns a fully qualified version of the data directory path.
        /// This is a read-only property to protect it from unnecessary changes.
        /// </summary>
        string DataDirectoryFull { get; }

        /// <summary>
        /// Determines whether a certificate management operation should be run on
        /// a schedule.
        /// </summary>
        bool CertManagerRunOnSchedule { get; set; }

        /// <summary>
        /// If CertManagerRunOnSchedule is set, represents the time interval in Hours
        /// for this operation to run. If CertManagerAutoSchedule is set, this value
        /// is unused.
        /// </summary>
        int CertManagerInterval { get; set; }

        /// <summary>
        /// Represents the parameters to pass to the certificate management process.
        /// </summary>
        string CertManagerParams { get; set; }

        /// <summary>
        /// Denotes the specific time windows when the service will run in CRL mode.
        /// If CertManagerAutoSchedule is set, this property will be set by profile management logic.
        /// </summary>
        IList<DateTime> CertManagerRunTimes { get; set; }

        /// <summary>
        /// Determines whether or not the application should automatically schedule CRL
        /// updates based on certificate policy.
        /// </summary>
        bool CertManagerAutoSchedule { get; set; }

        /// <summary>
        /// Determines whether or not PACS will suspend credentials if they are suspended
        /// in the database.
        /// </summary>
        bool SuspendBadgeInPacs { get; set; }

        /// <summary>
        /// Represents whether the grace period has been enabled.
        /// </summary>
        bool EnableGracePeriod { get; set; }

        /// <summary>
        /// Represents the grace period length that a user may decide. 
        /// </summary>
        int GracePeriodLength { get; set; }

        /// <summary>
        /// Determines whether to use the user-defined time (in DataImportUserDefinedTimeValue) or the
        /// schedule-derived (from profile settings) time.
        /// </summary>
        bool DataImportUserDefinedTime { get; set; }

        /// <summary>
        /// Represents the time at which imports will run on a daily basis if
        /// DataImportUserDefinedTime is set.
        /// </summary>
        DateTime DataImportUserDefinedTimeValue { get; set; }

        /// <summary>
        /// Whether to automatically change the import schedule based on assurance
        /// profiles.
        /// </summary>
        bool DataImportAutoSchedule { get; set; }

        /// <summary>
        /// Determines how often data imports should be run, if CertManagerAutoSchedule
        /// is false.
        /// </summary>
        int DataImportRunFrequency { get; set; }

        /// <summary>
        /// Units for data import run frequency property.
        /// </summary>
        FrequencyUnits DataImportRunFrequencyUnits { get; set; }

        /// <summary>
        /// Determines whether data imports are enabled at all.
        /// </summary>
        bool EnablePacsDataImport { get; set; }
                
        /// <summary>
        /// Determines whether card status imports are enabled at all.
        /// </summary>
        bool EnablePacsCardStatusImport { get; set; }
                
        /// <summary>
        /// Determines whether access right imports are enabled at all.
        /// </summary>
        bool EnablePacsAccessRightImport { get; set; }

        /// <summary>
        /// Whether the PIV certificate is read from the card and sent to the database at
        /// registration, as the client configuration describes for its copy of this flag.
        /// </summary>
        bool ReadPivCert { get; set; }

        /// <summary>
        /// Determines whether to synchronize credentials from the DB on PIV presentation.
        /// </summary>
        bool SyncOnStartup { get; set; }

        /// <summary>
        /// Represents the last time synchronization occurred accross the service boundary.
        /// This may be manual and/or automatic.
        /// </summary>
        DateTime LastSync { get; set; }

        /// <summary>
        /// Represents the name of the Excel 97 Spreadsheet used to store multimode card
        /// data at registration on Javelin-2 based biometrics (Quattro or Guard Dog).
        /// </summary>
        string TemplateFilename { get; set; }
      
        /// <summary>
        /// Specifies whether the SDK connectivity is enabled.
        /// </summary>
        bool EnableSdk { get; set; }

        /// <summary>
        /// Port on which to listen for SDK clients.
        /// </summary>
        int SdkPort { get; set; }

        /// <summary>
        /// Represents whether to use an SSL channel for communications with the SDK.
        /// </summary>
        bool SdkUseSsl { get; set; }

        /// <summary>
        /// SSL certificate file to use when UseSsl is true.
        /// </summary>
        string SdkSslCertificate { get; set; }

        /// <summary>
        /// Password for SSL certificate to use when UseSsl is true.
        /// </summary>
        string SdkSslPassword { get; set; }

        /// <summary>
        /// Whether the SDK should require that a client certificate is passed
        /// during the request.
        /// </summary>
        bool SdkRequireClientCert { get; set; }

        /// <summary>
        /// A list of configured SDK clients.
        /// </summary>
        IList<ISdkClient> SdkClients { get; }

        /// <summary>
        /// Specifies whether to listen for binary SDK connections.
        /// </summary>
        bool EnableBinarySdk { get; set; }

        /// <summary>
        /// The port on which to listen for SDK clients.
        /// </summary>
        int BinarySdkPort { get; set; }

        /// <summary>
        /// Specifies whether the Javelin interface is enabled.
        /// </summary>
        bool EnableJavelin { get; set; }

        /// <summary>
        /// Port used for the Javelin interface.
        /// </summary>
        int JavelinPort { get; set; }

        /// <summary>
        /// Specifies whether the Javelin PAM API interface is enabled.
        /// </summary>
        bool EnablePamApi { get; set; }
        
        /// <summary>
        /// Port used for the Javelin PAM API interface.
        /// </summary>
        int PamApiPort { get; set; }

        /// <summary>
        /// Determines whether the SDK should automatically check validity of registered
        /// cards against the blacklists as a command is processed.
        /// </summary>
        bool SdkForceBlacklistCheck { get; set; }

        /// <summary>
        /// Provides a Javelin/PAM configuration instance from the appropriate file.
        /// </summary>
        IJavelinConfiguration JavelinConfiguration { get; set; }

        /// <summary>
        /// Specifies whether or not remote ID publishing should be enabled.
        /// </summary>
        bool EnableIdPublish { get; set; }
        
        /// <summary>
        /// Endpoint port for TCP connections.
        /// </summary>
        int IdPublishPort { get; set; }
        
        /// <summary>
        /// Specifies whether to use SSL for TCP connections.
        /// </summary>
        bool IdPublishUseSsl { get; set; }
        
        /// <summary>
        /// SSL certificate file to use when UseSsl is true.
        /// </summary>
        string IdPublishSslCertificate { get; set; }

        /// <summary>
        /// Password for SSL certificate to use when UseSsl is true.
        /// </summary>
        string IdPublishSslPassword { get; set; }

        /// <summary>
        /// Clients allowed to use ID publishing, held in the same shape as the SDK client list so
        /// both can share one editor and loader.
        /// </summary>
        IList<ISdkClient> IdPublishClients { get; }

        /// <summary>
        /// Whether to require client certificates for access.
        /// </summary>
        bool IdPublishRequireClientCert { get; set; }

        /// <summary>
        /// Whether to enable email alerting to verify that the system is functioning properly.
        /// </summary>
        bool EnableEmailAlerts { get; set; }

        /// <summary>
        /// SMTP server to use for sending.
        /// </summary>
        string SmtpServer { get; set; }

        /// <summary>
        /// Email addresses to send warnings to.
        /// </summary>
        string Recipients { get; set; }

        /// <summary>
        /// Address that message is from.
        /// </summary>
        string FromAddress { get; set; }

        /// <summary>
        /// Whether to send email notifications to batch or immediate.
        /// Batched emails will be sent at 8 AM every day.
        /// </summary>
        bool EmailInBatch { get; set; }

        /// <summary>
        /// Gets or sets the door control options
        /// </summary>
        IDoorControlOptions DoorControlOptions { get; set; }

        /// <summary>
        /// Gets or sets the logic used to retrieve a cardholder's fully qualified user title.
        /// </summary>
        IUserTitle UserTitle { get; set; }

        /// <summary>
        /// Gets the collection of configured Wiegand formats.
        /// </summary>
        ICollection<IReaderFormat> DoorControlFormats { get; }

        /// <summary>
        /// Gets the list of configured card readers.
        /// </summary>
        ICollection<ISmartcardReaderConfiguration> CardReaderDevices { get; }

        /// <summary>
        /// Gets the list of configured capture devices.
        /// </summary>
        ICollection<IFingerprintScannerConfiguration> CaptureDevices { get; }

        /// <summary>
        /// Gets the list of configured blacklist plugins.
        /// </summary>
        ICollection<IBlacklistPluginConfiguration> BlacklistPlugins { get; }

		///<summary>Specifies a mapping of users and login information.</summary>
        ICollection<IUser> Users { get; }

        /// <summary>
        /// Specifies a set of fields to be stored with each cardholder credential.
        /// </summary>
        ICollection<IUserField> UserFields { get; }

        /// <summary>
        /// Represents a number of access rights to be stored with cardholder credentials.
        /// </summary>
        ICollection<IAccessRight> AccessRights { get; }

        /// <summary>
        /// PACS events known to the configuration; read-only, so callers change the collection's
        /// contents rather than replace it.
        /// </summary>
        ICollection<PACSEvents> PacsEvents { get; }

        /// <summary>
        /// Gets the selected card reader.
        /// </summary>
        ISmartcardReaderConfiguration ConfiguredCardReader { get; }

        /// <summary>
        /// Gets the selected capture device.
        /// </summary>
        IFingerprintScannerConfiguration ConfiguredCaptureDevice { get; }

        /// <summary>
        /// Gets a list of all the selected blacklist plugins.
        /// </summary>
        ICollection<IBlacklistPluginConfiguration> ConfiguredBlacklistPlugins { get; }

        #endregion

        #region Methods
        /// <summary>
        /// Moves settings a PACS plugin kept in an older layout into the serializer, so the plugin
        /// and serializer must both be non-null and ready before the call.
        /// </summary>
        void ConvertLegacyPluginConfiguration(IConfigurationSerializer serializer, IPACSPlugin plugin);

        /// <summary>
        /// Sets the current card reader.
        /// </summary>
        /// <param name="smartCard">Card Reader</param>
        void SetSmartcardDevice(ISmartcardReaderConfiguration smartCard);

        /// <summary>
        /// Sets the current fingerprint scanner.
        /// </summary>
        /// <param name="fingerPrint">Fingerprint Scanner</param>
        void SetCaptureDevice(IFingerprintScannerConfiguration fingerPrint);

        /// <summary>
        /// Sets the blacklist plugins.
        /// </summary>
        /// <param name="blackLists"></param>
        void SetBlacklistPlugins(ICollection<IBlacklistPluginConfiguration> blackLists);

        /// <summary>
        /// Returns an instance of the configured Keypad device.
        /// </summary>
        IKeypadDevice KeypadDevice { get; }

        /// <summary>
        /// Represents an implemented fingerprint device.
        /// </summary>
        IFingerprintScannerDevice CaptureDevice { get; }

        /// <summary>
        /// Represents an implemented card reader device.
        /// </summary>
        ISmartcardReader SmartcardReader { get; }

        /// <summary>
        /// Represents a blacklist plugin collection derived from plugin loader.
        /// </summary>
        ICollection<IBlacklistPlugin> BlacklistPlugin { get; }

        /// <summary>
        /// Returns the currently configured PACS plugin.
        /// </summary>
        IPACSPlugin PACSPlugin { get; }

        /// <summary>
        /// Represents the set of known configured PACS plugins.
        /// </summary>
        IList<IPACSPluginConfig> PACSPlugins { get; }

        /// <summary>
        /// Persists any changes made to this object.
        /// </summary>
        void Save();

        /// <summary>
        /// Logs the configuration settings visible by the application.
        /// </summary>
        void LogConfigSettings();
        #endregion
	}
}
