using Evsator.Application.Framework.Interfaces;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Application.Framework
{
    /// <summary>
	/// Represents the standardized interface for a framework-based application.
	/// </summary>
	public interface IApplicationFramework
	{
        /// <summary>
        /// Raised when the active configuration is replaced or reloaded; handlers should fetch
        /// Configuration again rather than keep an old reference.
        /// </summary>
        event ConfigurationChangedHandler ConfigurationChanged;

        /// <summary>
        /// Drops the loaded configuration so the next access builds a new one; subscribers learn of
        /// it through ConfigurationChanged.
        /// </summary>
        void ResetConfiguration();

		/// <summary>
		/// Retrieves the server configuration determined by the framework.
		/// </summary>
		IApplicationConfiguration Configuration { get; }

		/// <summary>
		/// Retrieves a client configuration object to be sent to clients on sync.
		/// </summary>
		IClientConfiguration ClientConfiguration { get; }
		
		/// <summary>
		/// Attempts to login the user against the User Mapping within framework configuration.
		/// </summary>
		/// <param name="userId">User ID</param>
		/// <param name="password">User password</param>
		/// <param name="newPassword">Empty or a new password for an administrator upon first login</param>
		/// <returns></returns>
		bool Login(string userId, string password, string newPassword);

        /// <summary>
        /// Single sign-on login that takes no password, so the caller must already have proven the
        /// user's identity; the matching IUser is marked through IsSso.
        /// </summary>
        bool LoginSso(string userId);

        /// <summary>
        /// Represents whether the current user is authenticated against the user mapping.
        /// </summary>
        bool IsLoggedIn { get; }

		/// <summary>
		/// Logs the current user out.
		/// </summary>
		void Logout();

		/// <summary>
		/// Exposes the platform for use outside the framework.
		/// </summary>
		IInternalPlatform Platform { get; }

        /// <summary>
        /// Exposes the capture controller via the framework.
        /// </summary>
        ICaptureController CaptureController { get; }

        /// <summary>
        /// Exposes the report controller via the framework.
        /// </summary>
        IReportController ReportController { get; }

        /// <summary>
        /// Exposes the verification controller via the framework.
        /// </summary>
        IVerificationController VerificationController { get; }

        /// <summary>
        /// Exposes the blacklist controller via the framework.
        /// </summary>
        IBlacklistController BlacklistController { get; }

        /// <summary>
        /// Exposes the PACS controller via the framework.
        /// </summary>
        IPACSController PACSController { get; }

        /// <summary>
        /// Exposes the Framework Controller via the framework.
        /// </summary>
        IFrameworkController FrameworkController { get; }

        /// <summary>
        /// Exposes the License Controller via the framework.
        /// </summary>
        ILicenseController LicenseController { get; }

        /// <summary>
        /// Exposes the remote communications controller via the framework.
        /// </summary>
        IRemoteCommunications RemoteCommunications { get; }

        /// <summary>
        /// Exposes the plugin loader for use in higher-level tools.
        /// </summary>
        IPluginLoader PluginLoader { get; }

        /// <summary>
        /// Exposes the audit controller.
        /// </summary>
        IAuditController AuditController { get; }

        /// <summary>
        /// Represents an object implementing the IKeyManager interface.
        /// </summary>
        IKeyManager KeyManager { get; }

        /// <summary>
        /// Door controller used to send Wiegand output for valid reads through the configured
        /// converters.
        /// </summary>
        IDoorController DoorController { get; }

        /// <summary>
        /// Licensing for SDK clients and readers; its limits bound how many SdkClients may be
        /// configured.
        /// </summary>
        ISdkLicenseController SdkLicenseController { get; }

        /// <summary>
        /// Licensing for ID publishing; its limit bounds registrations published to
        /// IdPublishClients.
        /// </summary>
        IIdPublishLicenseController IdPublishLicenseController { get; }

        /// <summary>
        /// Licensing for multi-PACS operation; its limit bounds how many PACS may be run at once.
        /// </summary>
        IMpxLicenseController MpxLicenseController { get; }

        /// <summary>
        /// Gets the configuration serializer.
        /// </summary>
        IConfigurationSerializer ConfigSerializer { get; }
	}
}
