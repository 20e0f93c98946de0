/*
 * Presents a tabbed dialog that edits the server configuration object held by the application
 * framework, working on that object directly. The Load handler copies configuration values into
 * the child editor controls. It also removes or hides tabs and layout rows according to the user
 * role, license options, multi-PACS mode and plugin capabilities, and attaches blacklist plugin
 * controls loaded from assemblies. OK and Apply both run IgnoreErrors first, which lists duplicate
 * names, addresses, user IDs and ports and lets the user carry on anyway. SaveChanges then copies
 * control values back, records whether a restart is needed and saves under a global lock, and
 * RestartNeeded exposes the accumulated restart flag.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Evsator.Applications.Verification.Config_controls;
using Evsator.Application.Framework;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification
{
	public class ServerConfiguration : Form
	{
		/// <summary>
		/// Supplies the configuration, PACS controller and license controllers that every load and
		/// save step reads; SaveChanges assigns edited values straight onto its Configuration
		/// object.
		/// </summary>
		private readonly IApplicationFramework _framework;
		/// <summary>
		/// Passed through to the PACS, multi-PACS and database editors as their service-running
		/// flag; the form itself never changes it.
		/// </summary>
		private readonly bool _serviceRunning;

		public ServerConfiguration(IApplicationFramework framework, bool serviceRunning)
		{
			_framework = framework;
			_serviceRunning = serviceRunning;
			InitializeComponent();
			// Assigned after InitializeComponent because helpProvider is only created inside that
			// method and would be null before it.
			helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
		}

		/// <summary>
		/// Builds the capability list on first read and caches it in mPacsCapabilities as a
		/// read-only wrapper. In multi-PACS mode the list stays empty, so every Contains check in
		/// the Load handler returns false and only the explicit multipacs terms can switch the
		/// related options on; otherwise it holds the single plugin's capabilities.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		private ICollection<PacsCapability> PACSCapabilities
		{
			get
			{
				if (mPacsCapabilities == null)
				{
					var capabilities = new List<PacsCapability>();
					if (!_framework.PACSController.IsMultiPACS)
					{
						capabilities.AddRange(_framework.Configuration.PACSPlugin.Capabilities);
					}

					mPacsCapabilities = capabilities.AsReadOnly();
				}

				return mPacsCapabilities;
			}
		}

		/// <summary>
		/// Loads the plugin assembly named by the PKI configuration entry through DynamicLoader on
		/// each read, and yields null when no such entry exists; PkiBlacklistControl keeps the
		/// control taken from it.
		/// </summary>
		private IBlacklistPlugin PkiBlacklist
		{
			get
			{
				var configuration = PkiBlacklistConfig;
				return configuration == null ? null : DynamicLoader.Load<IBlacklistPlugin>(configuration.AssemblyPath);
			}
		}

		private IBlacklistPluginConfiguration PkiBlacklistConfig
		{
			get
			{
				// Searches all available blacklist plugins by exact, case-sensitive comparison of
				// the assembly path; the first match wins, and null means the plugin is not
				// available.
				return _framework.Configuration.BlacklistPlugins.FirstOrDefault(e => e.AssemblyPath == "PKI Plugin.dll");
			}
		}

		/// <summary>
		/// Unlike PkiBlacklistConfig this searches ConfiguredBlacklistPlugins, so it reports
		/// whether the plugin is currently switched on; Load uses it to seed the control's
		/// BlacklistEnabled state.
		/// </summary>
		private bool PkiBlacklistConfigured
		{
			get { return _framework.Configuration.ConfiguredBlacklistPlugins.Count(e => e.AssemblyPath == "PKI Plugin.dll") != 0; }
		}

		/// <summary>
		/// Fetches the control on first read and returns the same instance afterwards, so the
		/// control added to the tab in Load is the one SaveChanges later reads and writes; it stays
		/// null when the plugin cannot be resolved.
		/// </summary>
		public BlacklistControlBase PkiBlacklistControl
		{
			get
			{
				return pkiBlacklistControl ??
					   (pkiBlacklistControl = PkiBlacklist != null ? PkiBlacklist.BlacklistControl : null);
			}
		}

		/// <summary>
		/// Same pattern as PkiBlacklist, for the TWIC CCL plugin entry.
		/// </summary>
		private IBlacklistPlugin TwicCclBlacklist
		{
			get
			{
				var configuration = TwicCclBlacklistConfig;
				return configuration == null ? null : DynamicLoader.Load<IBlacklistPlugin>(configuration.AssemblyPath);
			}
		}

		private IBlacklistPluginConfiguration TwicCclBlacklistConfig
		{
			get
			{
				// Exact, case-sensitive match on the TWIC CCL assembly path among all available
				// blacklist plugins; null when absent.
				return _framework.Configuration.BlacklistPlugins.FirstOrDefault(e => e.AssemblyPath == "TWIC CCL Plugin.dll");
			}
		}

		private bool TwicCclBlacklistConfigured
		{
			// Reports whether the TWIC CCL plugin is among the switched-on plugins, which seeds
			// its control's enabled state in Load.
			get { return _framework.Configuration.ConfiguredBlacklistPlugins.Count(e => e.AssemblyPath == "TWIC CCL Plugin.dll") != 0; }
		}

		/// <summary>
		/// Caches the TWIC CCL control in twicCclBlacklistControl on first read so Load and
		/// SaveChanges work with one instance; null when the plugin cannot be resolved.
		/// </summary>
		public BlacklistControlBase TwicCclBlacklistControl
		{
			get
			{
				if (twicCclBlacklistControl == null)
				{
					twicCclBlacklistControl = TwicCclBlacklist != null ? TwicCclBlacklist.BlacklistControl : null;
				}

				return twicCclBlacklistControl;
			}
		}

		/// <summary>
		/// Fills every editor from the current configuration; it runs on the form's Load event,
		/// after InitializeComponent has created all designer controls.
		/// </summary>
		private void ServerConfiguration_Load(object sender, EventArgs e)
		{
			// Anyone but an Administrator loses the Users tab, yet usersConfig is still filled
			// below and SaveChanges still copies its list back, so the stored users pass through
			// the hidden control on every save.
			if (_framework.Configuration.Role != UserRole.Administrator)
			{
				tabControlConfig.TabPages.Remove(tabPageUsers);
			}

			bool multipacs = _framework.PACSController.IsMultiPACS;

            // IP configuration is switched off here although the designer switches it on, and no
            // address is loaded; only port and TLS settings are edited in this control.
            pacsServiceConfig.EnableIpConfig = false;
			pacsServiceConfig.ServerPort = _framework.Configuration.ServerPort;
			pacsServiceConfig.UseSsl = _framework.Configuration.UseSsl;
            pacsServiceConfig.SslCertificate = _framework.Configuration.SslCertificate;
            pacsServiceConfig.SslPassword = _framework.Configuration.SslPassword;

			// The MPX connection flag is forced to false in multi-PACS mode, where the control is
			// also disabled and hidden; SaveChanges writes EnableMultiPacsConnection back in every
			// mode, so the value placed here is what gets saved unless the control changes it.
			mpxServerConfig.EnableMultiPacsConnection = _framework.Configuration.EnableMpxServer && !multipacs;
			mpxServerConfig.Framework = _framework;
			mpxServerConfig.MultiPacsServerAddress = _framework.Configuration.MpxServerUrl;
			mpxServerConfig.MultiPacsServerPortNumber = _framework.Configuration.MpxServerPort;
			mpxServerConfig.Enabled = !multipacs;
			mpxServerConfig.Visible = !multipacs;

			usersConfig.CurrentUserId = _framework.Configuration.UserId;
			usersConfig.HideApplicationOptions = true;
			usersConfig.Users = _framework.Configuration.Users;
			blacklistConfig.BlacklistRegistrationEnabled = _framework.Configuration.CheckBlacklistsRegistration;
			blacklistConfig.BlacklistUpdaterEnabled = _framework.Configuration.RunBlacklistUpdater;
			blacklistConfig.BlacklistUpdaterInterval = _framework.Configuration.BlacklistUpdaterInterval;
			blacklistConfig.UseFascNAsFederalPivICardID = _framework.Configuration.UseFascNAsFederalPivICardID;

			// Plugin controls are added to their tab at run time and docked to fill it;
			// BlacklistEnabled is seeded from the configured-plugin list before the control reads
			// its own settings from the configuration.
			if (PkiBlacklistControl != null)
			{
				tabPageCertificateValidation.Controls.Add(PkiBlacklistControl);
				PkiBlacklistControl.Dock = DockStyle.Fill;
				PkiBlacklistControl.BlacklistEnabled = PkiBlacklistConfigured;
				PkiBlacklistControl.ReadBlacklistConfig(_framework.Configuration);
			}

			if (TwicCclBlacklistControl != null)
			{
				tabPageTwicValidation.Controls.Add(TwicCclBlacklistControl);
				// While the TWIC control downloads, OK, Apply and Cancel are disabled so the
				// dialog cannot save or close mid-download; DownloadCompleted enables all three
				// again.
				TwicCclBlacklistControl.DownloadStarted += (o, args) => buttonOk.Enabled = buttonApply.Enabled = buttonCancel.Enabled = false;
				TwicCclBlacklistControl.DownloadCompleted += (o, args) => buttonOk.Enabled = buttonApply.Enabled = buttonCancel.Enabled = true;
				TwicCclBlacklistControl.Dock = DockStyle.Fill;
				TwicCclBlacklistControl.BlacklistEnabled = TwicCclBlacklistConfigured;
				TwicCclBlacklistControl.ReadBlacklistConfig(_framework.Configuration);
			}

			// In single-PACS mode the plugin editor gets the plugin and its configuration, the
			// layout row holding pacsConfig takes the full height and the multi-PACS row collapses
			// to zero; rows are found with GetRow, so moving a control to another cell in the
			// designer does not break this. The multipacs branch below does the reverse.
			if (!_framework.PACSController.IsMultiPACS)
			{
				pacsConfig.ApplicationFramework = _framework;
				pacsConfig.IsServiceRunning = _serviceRunning;
				pacsConfig.PACSPlugin = _framework.Configuration.PACSPlugin;
				pacsConfig.Configuration = _framework.Configuration.PACSPlugin.Configuration;
				int pacsConfigRow = pacsTabTableLayoutPanel.GetRow(pacsConfig);
				pacsTabTableLayoutPanel.RowStyles[pacsConfigRow].SizeType = SizeType.Percent;
				pacsTabTableLayoutPanel.RowStyles[pacsConfigRow].Height = 100;
				int multiPacsRow = pacsTabTableLayoutPanel.GetRow(multiPACSConfig);
				pacsTabTableLayoutPanel.RowStyles[multiPacsRow].SizeType = SizeType.Absolute;
				pacsTabTableLayoutPanel.RowStyles[multiPacsRow].Height = 0;
			}

			// TemplateFile is loaded here and saved by SaveChanges in both modes, although
			// pacsConfig is only visible in single-PACS mode.
			pacsConfig.TemplateFile = _framework.Configuration.TemplateFilename;
			pacsConfig.Visible = !multipacs;
			// The events editor is usable in multi-PACS mode or when the plugin reports at least
			// one of these six receive capabilities; a plugin reporting only
			// CanReceiveCredentialRevoked is enough. ReaderMessage events have no capability test
			// here.
			pacsEventsConfig.Enabled = multipacs || PACSCapabilities.Contains(PacsCapability.CanReceiveCredentialValidationError)
										|| PACSCapabilities.Contains(PacsCapability.CanReceiveCredentialRevoked)
                                        || PACSCapabilities.Contains(PacsCapability.CanReceiveCredentialActivated)
                                        || PACSCapabilities.Contains(PacsCapability.CanReceiveCardValidation)
                                        || PACSCapabilities.Contains(PacsCapability.CanReceiveCardValidationFailed)
                                        || PACSCapabilities.Contains(PacsCapability.CanReceiveAccessGrantedMessage);
			pacsEventsConfig.MultiPACS = multipacs;
			pacsEventsConfig.PacsCapabilities = PACSCapabilities;
			// Each flag mirrors membership of the matching event in the configured PacsEvents
			// collection; SaveChanges clears that collection and rebuilds it from these flags.
			pacsEventsConfig.SendAccessGrantedMessageEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.AccessGrantedMessage);
			pacsEventsConfig.SendCardValidationEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.CardValidation);
			pacsEventsConfig.SendCardValidationFailedEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.CardValidationFailed);
			pacsEventsConfig.SendCredentialValidationErrorEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.CredentialValidationError);
			pacsEventsConfig.SendCredentialRevokedEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.CredentialRevoked);
            pacsEventsConfig.SendCredentialActivatedEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.CredentialActivated);
            pacsEventsConfig.SendReaderMessageEvents = _framework.Configuration.PacsEvents.Contains(PACSEvents.ReaderMessage);
			multiPACSConfig.Framework = _framework;
			multiPACSConfig.Visible = multipacs;
			// In multi-PACS mode the connector editor receives every available plugin plus the
			// configured connectors, which SaveChanges later compares by GUID to find removed
			// connectors.
			if (multipacs)
			{
				multiPACSConfig.IsServiceRunning = _serviceRunning;
				multiPACSConfig.AvailablePlugins = _framework.PACSController.AllPlugins;
				multiPACSConfig.PACSConnectors = _framework.Configuration.PACSPlugins;

				int pacsConfigRow = pacsTabTableLayoutPanel.GetRow(pacsConfig);
				pacsTabTableLayoutPanel.RowStyles[pacsConfigRow].SizeType = SizeType.Absolute;
				pacsTabTableLayoutPanel.RowStyles[pacsConfigRow].Height = 0;
				int multiPacsRow = pacsTabTableLayoutPanel.GetRow(multiPACSConfig);
				pacsTabTableLayoutPanel.RowStyles[multiPacsRow].SizeType = SizeType.Percent;
				pacsTabTableLayoutPanel.RowStyles[multiPacsRow].Height = 100;
			}

			// The certificate manager editor is enabled only with the CredentialManager license
			// option; without it the whole tab is removed further down.
			certificateMgrParmsConfig.Enabled = _framework.LicenseController.Options[LicenseOptions.CredentialManager];
			certificateMgrParmsConfig.Schedule = _framework.Configuration.CertManagerRunOnSchedule;
			certificateMgrParmsConfig.Interval = _framework.Configuration.CertManagerInterval;
			certificateMgrParmsConfig.Times = _framework.Configuration.CertManagerRunTimes;
			certificateMgrParmsConfig.AutoSchedule = _framework.Configuration.CertManagerAutoSchedule;
			certificateMgrParmsConfig.SuspendBadge = _framework.Configuration.SuspendBadgeInPacs;
			certificateMgrParmsConfig.EnableGracePeriod = _framework.Configuration.EnableGracePeriod;
			certificateMgrParmsConfig.GracePeriodHours = _framework.Configuration.GracePeriodLength;
			certificateMgrParmsConfig.EnableEmailAlerts = _framework.Configuration.EnableEmailAlerts;
			certificateMgrParmsConfig.SmtpServer = _framework.Configuration.SmtpServer;
			certificateMgrParmsConfig.Recipients = _framework.Configuration.Recipients;
			certificateMgrParmsConfig.FromAddress = _framework.Configuration.FromAddress;
			certificateMgrParmsConfig.EmailInBatch = _framework.Configuration.EmailInBatch;
            // Multi-PACS mode always allows credential activation and deactivation; otherwise the
            // single plugin must report the matching capability.
            certificateMgrParmsConfig.CanActivateCredential = multipacs || PACSCapabilities.Contains(PacsCapability.CanActivateCredential);
            certificateMgrParmsConfig.CanDeactivateCredential = multipacs || PACSCapabilities.Contains(PacsCapability.CanDeactivateCredential);

			// Worked example: single-PACS, DataImport licensed, plugin reporting only
			// CanImportCardData gives importAccessRight false, importCardData true and
			// importCardStatus false, so the import editor is enabled. In multi-PACS mode card
			// data import is always false, access rights are always true and card status depends
			// only on the license.
			bool dataImportOption = _framework.LicenseController.Options[LicenseOptions.DataImport];
			bool importAccessRight = PACSCapabilities.Contains(PacsCapability.CanImportAccessRights) || multipacs;
			bool importCardData = PACSCapabilities.Contains(PacsCapability.CanImportCardData) && dataImportOption &&
								  !multipacs;
			bool importCardStatus = dataImportOption && (PACSCapabilities.Contains(PacsCapability.CanImportCardStatus) || multipacs);
			dataImportConfig.Enabled = importAccessRight || importCardData || importCardStatus;
			// The auto flag is cleared first, then one scheduling mode is set true: auto schedule
			// takes precedence over a user-defined time, and frequency is the fallback when
			// neither is stored.
			dataImportConfig.DataImportAutoSchedule = false;
			if (_framework.Configuration.DataImportAutoSchedule)
			{
				dataImportConfig.DataImportAutoSchedule = true;
			}
			else if (_framework.Configuration.DataImportUserDefinedTime)
			{
				dataImportConfig.DataImportUserDefinedTime = true;
			}
			else
			{
				dataImportConfig.DataImportFrequency = true;
			}

			dataImportConfig.CanImportAccessRights = importAccessRight;
			dataImportConfig.CanImportCredentialData = importCardData;
			dataImportConfig.CanImportCredentialStatus = importCardStatus;
			dataImportConfig.DataImportFrequencyValue = _framework.Configuration.DataImportRunFrequency;
			dataImportConfig.DataImportFrequencyUnits = _framework.Configuration.DataImportRunFrequencyUnits;
			dataImportConfig.DataImportUserDefinedTimeValue = _framework.Configuration.DataImportUserDefinedTimeValue;
			dataImportConfig.EnablePacsDataImport = _framework.Configuration.EnablePacsDataImport;
			dataImportConfig.EnablePacsCardStatusImport = _framework.Configuration.EnablePacsCardStatusImport;
			dataImportConfig.EnablePacsAccessRightImport = _framework.Configuration.EnablePacsAccessRightImport;

            // Uses the same three import flags that decide dataImportConfig.Enabled.
            tabPagePacsContinued.Visible = importAccessRight || importCardData || importCardStatus;

			certificateMgrDbConfig.Initialize();
			certificateMgrDbConfig.ApplicationFramework = _framework;
			certificateMgrDbConfig.IsPACSServiceRunning = _serviceRunning;
			certificateMgrDbConfig.DataProvider = _framework.Configuration.DataStorageProvider;
			certificateMgrDbConfig.ConnectionString = _framework.Configuration.ConnectionString;
			certificateMgrDbConfig.ReportsConnectionString = _framework.Configuration.ReportsConnectionString;
			certificateMgrDbConfig.EncryptDb = _framework.Configuration.EncryptCredentialDb;
            certificateMgrDbConfig.StoreBiometrics = _framework.Configuration.StoreBiometrics;
			certificateMgrDbConfig.AutoAddClients = _framework.Configuration.AutoAddClients;

			assuranceProfilesControl.ApplicationFramework = _framework;
			assuranceProfilesControl.AssuranceProfiles = _framework.Configuration.AssuranceProfiles;

			// Each API here has its own enabled flag and port; all four ports are among those
			// IgnoreErrors checks for clashes, and changing any of them sets the restart flag in
			// SaveChanges.
			rsClientsControl.ApplicationFramework = _framework;
			rsClientsControl.AlwaysCheckBlacklists = _framework.Configuration.SdkForceBlacklistCheck;
			rsClientsControl.BinaryApiEnabled = _framework.Configuration.EnableBinarySdk;
			rsClientsControl.BinaryApiPort = _framework.Configuration.BinarySdkPort;
			rsClientsControl.JavelinApiEnabled = _framework.Configuration.EnableJavelin;
			rsClientsControl.JavelinApiPort = _framework.Configuration.JavelinPort;
			rsClientsControl.ReaderServicesClients = _framework.Configuration.SdkClients;
			rsClientsControl.TlsKeyFileName = _framework.Configuration.SdkSslCertificate;
			rsClientsControl.TlsMutualAuthenticationEnabled = _framework.Configuration.SdkRequireClientCert;
			rsClientsControl.TlsEnabled = _framework.Configuration.SdkUseSsl;
			rsClientsControl.TlsKeyFilePassword = _framework.Configuration.SdkSslPassword;
			rsClientsControl.XmlRpcApiEnabled = _framework.Configuration.EnableSdk;
			rsClientsControl.XmlRpcApiPort = _framework.Configuration.SdkPort;
			rsClientsControl.PamApiEnabled = _framework.Configuration.EnablePamApi;
			rsClientsControl.PamApiPort = _framework.Configuration.PamApiPort;

			// The ID publisher editor also receives the PACS connector list; its port is checked
			// for clashes as well.
			idPublisherConfig.PacsPlugins = _framework.Configuration.PACSPlugins;
			idPublisherConfig.EnableIdPublish = _framework.Configuration.EnableIdPublish;
			idPublisherConfig.Port = _framework.Configuration.IdPublishPort;
			idPublisherConfig.UseSsl = _framework.Configuration.IdPublishUseSsl;
			idPublisherConfig.Clients = _framework.Configuration.IdPublishClients;
			idPublisherConfig.SslCertificate = _framework.Configuration.IdPublishSslCertificate;
			idPublisherConfig.SslPassword = _framework.Configuration.IdPublishSslPassword;
			idPublisherConfig.RequireClientCert = _framework.Configuration.IdPublishRequireClientCert;

			// Tabs are removed only after their controls have been filled, so SaveChanges still
			// writes back the values these hidden controls hold.
			if (!_framework.LicenseController.Options[LicenseOptions.CredentialManager])
			{
				tabControlConfig.TabPages.Remove(tabPageCertManager);
			}

		    if (!_framework.LicenseController.Options[LicenseOptions.IdPublisher])
		    {
                tabControlConfig.TabPages.Remove(tabPageIdPublisher);
		    }

			// Runs the tab-change handler once so that focus is placed for the initially selected
			// tab, as it is after every later tab change.
			tabControlConfig_SelectedIndexChanged(tabControlConfig, EventArgs.Empty);
		}

		/// <summary>
		/// Becomes true once any Apply or OK has saved a change to a listening port, TLS setting,
		/// database setting or API enable flag, and stays true for the form's lifetime.
		/// </summary>
		public bool RestartNeeded
		{
			get { return restartNeeded; }
		}

		/// <summary>
		/// Copies every editor's value back into the shared configuration object, then saves it
		/// under one GlobalLock together with the enabled blacklist settings and the clearing of
		/// removed connectors.
		/// </summary>
		private void SaveChanges()
		{
			// This check must run before the assignments below, because afterwards configuration
			// and controls hold equal values and every comparison would be false. The leading
			// restartNeeded term keeps the flag set: if an Apply changes ServerPort from 8080 to
			// 8443, a later OK with no further change still reports true.
			restartNeeded = restartNeeded
							|| _framework.Configuration.ServerPort != pacsServiceConfig.ServerPort
							|| _framework.Configuration.UseSsl != pacsServiceConfig.UseSsl
							|| _framework.Configuration.SslCertificate != pacsServiceConfig.SslCertificate
							|| _framework.Configuration.SslPassword != pacsServiceConfig.SslPassword
							|| _framework.Configuration.DataStorageProvider != certificateMgrDbConfig.DataProvider
							|| _framework.Configuration.ConnectionString != certificateMgrDbConfig.ConnectionString
							|| _framework.Configuration.EncryptCredentialDb != certificateMgrDbConfig.EncryptDb
							|| _framework.Configuration.EnableSdk != rsClientsControl.XmlRpcApiEnabled
							|| _framework.Configuration.SdkPort != rsClientsControl.XmlRpcApiPort
							|| _framework.Configuration.SdkUseSsl != rsClientsControl.TlsEnabled
							|| _framework.Configuration.SdkSslCertificate != rsClientsControl.TlsKeyFileName
							|| _framework.Configuration.SdkSslPassword != rsClientsControl.TlsKeyFilePassword
							|| _framework.Configuration.SdkRequireClientCert != rsClientsControl.TlsMutualAuthenticationEnabled
							|| _framework.Configuration.EnableBinarySdk != rsClientsControl.BinaryApiEnabled
							|| _framework.Configuration.BinarySdkPort != rsClientsControl.BinaryApiPort
							|| _framework.Configuration.EnableJavelin != rsClientsControl.JavelinApiEnabled
							|| _framework.Configuration.JavelinPort != rsClientsControl.JavelinApiPort
                            || _framework.Configuration.EnablePamApi != rsClientsControl.PamApiEnabled
                            || _framework.Configuration.PamApiPort != rsClientsControl.PamApiPort
                            || _framework.Configuration.EnableIdPublish != idPublisherConfig.EnableIdPublish
                            || _framework.Configuration.IdPublishPort != idPublisherConfig.Port
                            || _framework.Configuration.IdPublishUseSsl != idPublisherConfig.UseSsl
							|| _framework.Configuration.IdPublishSslCertificate != idPublisherConfig.SslCertificate
							|| _framework.Configuration.IdPublishSslPassword != idPublisherConfig.SslPassword
							|| _framework.Configuration.IdPublishRequireClientCert != idPublisherConfig.RequireClientCert;

			// PacsEvents is emptied here and refilled from the event flags further down, so an
			// event left unselected drops out of the configuration.
			_framework.Configuration.PacsEvents.Clear();

			_framework.Configuration.ServerPort = pacsServiceConfig.ServerPort;
			_framework.Configuration.UseSsl = pacsServiceConfig.UseSsl;
			_framework.Configuration.SslCertificate = pacsServiceConfig.SslCertificate;
			_framework.Configuration.SslPassword = pacsServiceConfig.SslPassword;

			_framework.Configuration.EnableMpxServer = mpxServerConfig.EnableMultiPacsConnection;
			_framework.Configuration.MpxServerUrl = mpxServerConfig.MultiPacsServerAddress;
			_framework.Configuration.MpxServerPort = mpxServerConfig.MultiPacsServerPortNumber;

			_framework.Configuration.CertManagerRunOnSchedule = certificateMgrParmsConfig.Schedule;
			_framework.Configuration.CertManagerInterval = certificateMgrParmsConfig.Interval;
			_framework.Configuration.CertManagerRunTimes = certificateMgrParmsConfig.Times;
			_framework.Configuration.CertManagerAutoSchedule = certificateMgrParmsConfig.AutoSchedule;
			_framework.Configuration.SuspendBadgeInPacs = certificateMgrParmsConfig.SuspendBadge;
			_framework.Configuration.EnableGracePeriod = certificateMgrParmsConfig.EnableGracePeriod;
			_framework.Configuration.GracePeriodLength = certificateMgrParmsConfig.GracePeriodHours;
			_framework.Configuration.EnableEmailAlerts = certificateMgrParmsConfig.EnableEmailAlerts;
			_framework.Configuration.SmtpServer = certificateMgrParmsConfig.SmtpServer;
			_framework.Configuration.Recipients = certificateMgrParmsConfig.Recipients;
			_framework.Configuration.FromAddress = certificateMgrParmsConfig.FromAddress;
			_framework.Configuration.EmailInBatch = certificateMgrParmsConfig.EmailInBatch;
            if (pacsEventsConfig.SendCredentialValidationErrorEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.CredentialValidationError);
            }
            if (pacsEventsConfig.SendCredentialRevokedEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.CredentialRevoked);
            }
            if (pacsEventsConfig.SendCredentialActivatedEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.CredentialActivated);
            }
            if (pacsEventsConfig.SendCardValidationEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.CardValidation);
            }
            if (pacsEventsConfig.SendCardValidationFailedEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.CardValidationFailed);
            }
            if (pacsEventsConfig.SendAccessGrantedMessageEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.AccessGrantedMessage);
            }
            if (pacsEventsConfig.SendReaderMessageEvents)
            {
                _framework.Configuration.PacsEvents.Add(PACSEvents.ReaderMessage);
            }

			_framework.Configuration.DataImportRunFrequency = dataImportConfig.DataImportFrequencyValue;
			_framework.Configuration.DataImportRunFrequencyUnits = dataImportConfig.DataImportFrequencyUnits;
			_framework.Configuration.DataImportAutoSchedule = dataImportConfig.DataImportAutoSchedule;
			_framework.Configuration.DataImportUserDefinedTime = dataImportConfig.DataImportUserDefinedTime;
			_framework.Configuration.DataImportUserDefinedTimeValue = dataImportConfig.DataImportUserDefinedTimeValue;
			_framework.Configuration.EnablePacsDataImport = dataImportConfig.EnablePacsDataImport;
			_framework.Configuration.EnablePacsCardStatusImport = dataImportConfig.EnablePacsCardStatusImport;
			_framework.Configuration.EnablePacsAccessRightImport = dataImportConfig.EnablePacsAccessRightImport;

			_framework.Configuration.DataStorageProvider = certificateMgrDbConfig.DataProvider;
			_framework.Configuration.ConnectionString = certificateMgrDbConfig.ConnectionString;
			_framework.Configuration.ReportsConnectionString = certificateMgrDbConfig.ReportsConnectionString;
			_framework.Configuration.EncryptCredentialDb = certificateMgrDbConfig.EncryptDb;
            _framework.Configuration.StoreBiometrics = certificateMgrDbConfig.StoreBiometrics;
			_framework.Configuration.AutoAddClients = certificateMgrDbConfig.AutoAddClients;

            _framework.Configuration.AssuranceProfiles = assuranceProfilesControl.AssuranceProfiles;

			// SDK clients are replaced wholesale rather than merged, and the SDK license
			// controller saves afterwards; ID publisher clients and users below follow the same
			// clear-and-refill pattern.
			_framework.Configuration.SdkClients.Clear();
			foreach (ISdkClient sdkClient in rsClientsControl.ReaderServicesClients)
			{
				_framework.Configuration.SdkClients.Add(sdkClient);
			}
			_framework.SdkLicenseController.Save();
			_framework.Configuration.EnableSdk = rsClientsControl.XmlRpcApiEnabled;
			_framework.Configuration.SdkPort = rsClientsControl.XmlRpcApiPort;
			_framework.Configuration.SdkUseSsl = rsClientsControl.TlsEnabled;
			_framework.Configuration.SdkSslCertificate = rsClientsControl.TlsKeyFileName;
			_framework.Configuration.SdkSslPassword = rsClientsControl.TlsKeyFilePassword;
			_framework.Configuration.SdkRequireClientCert = rsClientsControl.TlsMutualAuthenticationEnabled;
			_framework.Configuration.SdkForceBlacklistCheck = rsClientsControl.AlwaysCheckBlacklists;
			_framework.Configuration.EnableBinarySdk = rsClientsControl.BinaryApiEnabled;
			_framework.Configuration.BinarySdkPort = rsClientsControl.BinaryApiPort;
			_framework.Configuration.EnableJavelin = rsClientsControl.JavelinApiEnabled;
			_framework.Configuration.JavelinPort = rsClientsControl.JavelinApiPort;
		    _framework.Configuration.EnablePamApi = rsClientsControl.PamApiEnabled;
		    _framework.Configuration.PamApiPort = rsClientsControl.PamApiPort;

            _framework.Configuration.EnableIdPublish = idPublisherConfig.EnableIdPublish;
            _framework.Configuration.IdPublishPort = idPublisherConfig.Port;
            _framework.Configuration.IdPublishUseSsl = idPublisherConfig.UseSsl;
			_framework.Configuration.IdPublishSslCertificate = idPublisherConfig.SslCertificate;
			_framework.Configuration.IdPublishSslPassword = idPublisherConfig.SslPassword;
			_framework.Configuration.IdPublishRequireClientCert = idPublisherConfig.RequireClientCert;
            _framework.Configuration.IdPublishClients.Clear();
            foreach (var client in idPublisherConfig.Clients)
            {
                _framework.Configuration.IdPublishClients.Add(client);
            }
		    _framework.IdPublishLicenseController.Save();

			// Users are rewritten from usersConfig even when the Users tab was removed for
			// non-administrators.
			_framework.Configuration.Users.Clear();
			foreach (IUser user in usersConfig.Users)
			{
				_framework.Configuration.Users.Add(user);
			}

			// Only plugins whose controls exist and are enabled are registered; for example PKI
			// enabled and TWIC disabled gives one entry and switches certificate handling on,
			// while an empty list switches it off.
			var configurations = new List<IBlacklistPluginConfiguration>();
			if ((PkiBlacklistControl != null) && PkiBlacklistControl.BlacklistEnabled)
			{
				configurations.Add(PkiBlacklistConfig);
			}

			if ((TwicCclBlacklistControl != null) && TwicCclBlacklistControl.BlacklistEnabled)
			{
				configurations.Add(TwicCclBlacklistConfig);
			}

			_framework.Configuration.SetBlacklistPlugins(configurations);
			_framework.Configuration.CheckBlacklistsRegistration = blacklistConfig.BlacklistRegistrationEnabled;
			_framework.Configuration.EnableCertificateHandling = configurations.Count != 0;
			_framework.Configuration.RunBlacklistUpdater = blacklistConfig.BlacklistUpdaterEnabled;
			_framework.Configuration.BlacklistUpdaterInterval = blacklistConfig.BlacklistUpdaterInterval;
			_framework.Configuration.UseFascNAsFederalPivICardID = blacklistConfig.UseFascNAsFederalPivICardID;

			_framework.Configuration.TemplateFilename = pacsConfig.TemplateFile;
			// The plugin's own configuration is copied back only in single-PACS mode, matching
			// Load, which assigned it to pacsConfig only then.
			if (!_framework.PACSController.IsMultiPACS)
			{
				_framework.Configuration.PACSPlugin.Configuration = pacsConfig.Configuration;
			}

			if (pacsEventsConfig.SendCardValidationEvents)
			{
				_framework.Configuration.PacsEvents.Add(PACSEvents.CardValidation);
			}

			if (pacsEventsConfig.SendCardValidationFailedEvents)
			{
				_framework.Configuration.PacsEvents.Add(PACSEvents.CardValidationFailed);
			}

			// In multi-PACS mode this collects the GUID of each previously configured connector
			// that is missing from the edited list; stored GUIDs A, B, C with edited connectors A,
			// C give just B. The stored list is then replaced by the edited one.
			var newPlugins = new List<string>();
			if (_framework.PACSController.IsMultiPACS)
			{
				foreach (var plugin in _framework.Configuration.PACSPlugins)
				{
					bool foundPlugin = false;
					foreach (var plugin2 in multiPACSConfig.PACSConnectors)
					{
						if (plugin.GUID == plugin2.GUID)
						{
							foundPlugin = true;
							break;
						}
					}
					if (!foundPlugin)
					{
						newPlugins.Add(plugin.GUID);
					}
				}

				_framework.Configuration.PACSPlugins.Clear();
				foreach (var connector in multiPACSConfig.PACSConnectors)
				{
					_framework.Configuration.PACSPlugins.Add(connector);
				}
			}

			// The lock keyed on the configuration path is held while the configuration is saved,
			// the enabled blacklist plugins write their settings and removed connectors are
			// cleared; the using block releases it even when one of these steps throws.
			using (new GlobalLock(AppFramework.ConfigurationPath))
			{
				_framework.Configuration.Save();

				if ((PkiBlacklistControl != null) && PkiBlacklistControl.BlacklistEnabled)
				{
					PkiBlacklistControl.WriteBlacklistConfig(_framework.Configuration);
				}

				if ((TwicCclBlacklistControl != null) && TwicCclBlacklistControl.BlacklistEnabled)
				{
					TwicCclBlacklistControl.WriteBlacklistConfig(_framework.Configuration);
				}

				foreach (var id in newPlugins)
				{
					// A wrapper keyed by each removed connector's GUID clears that connector's
					// stored settings through the framework's configuration serializer.
					new ConfigurationSerializerWrapper(id, _framework.ConfigSerializer).Clear();
				}
			}
		}

		/// <summary>
		/// Validates, saves and closes with OK; conflicts the user does not accept leave the dialog
		/// open, because DialogResult None does not close a modal form.
		/// </summary>
		private void buttonOk_Click(object sender, EventArgs e)
		{
			try
			{
				if (!IgnoreErrors())
				{
					DialogResult = DialogResult.None;
					return;
				}

				SaveChanges();
                DialogResult = DialogResult.OK;
			}
			catch (Exception exception)
			{
				// After the error is shown the dialog closes with Cancel; any assignments
				// SaveChanges already made to the shared configuration object remain in memory.
				ExceptionForm.Show(this, "Unexpected exception raised while validating application configuration",
					exception);
				DialogResult = DialogResult.Cancel;
			}
		}

		/// <summary>
		/// Returns true when nothing conflicts; otherwise it shows the numbered conflicts in
		/// ConflictsForm and returns true only when the user closes it with OK, so callers may save
		/// despite conflicts.
		/// </summary>
		private bool IgnoreErrors()
		{
			var errors = new List<string>();

			// Check uniqueness of assurance profile
			var profileNames = new Dictionary<string, bool>();
			foreach (var profile in assuranceProfilesControl.AssuranceProfiles)
			{
				// Names are compared after trimming, upper-casing and one pass that turns each
				// pair of spaces into one, so " Gold " and "gold" collide, and "A   B" with three
				// spaces becomes "A  B". Duplicates land on one key, so a dictionary smaller than
				// the list means a clash: "Gold", "gold", "Silver" give two keys for three
				// profiles.
				profileNames[profile.Name.Trim().ToUpper().Replace("  ", " ")] = true;
			}
			if (profileNames.Count != assuranceProfilesControl.AssuranceProfiles.Count)
			{
				// Numbers come from the current error count, so the first message is [1] and each
				// later check continues the sequence.
				errors.Add("[" + (errors.Count + 1) + "] Two or more assurance profiles have the same description.");
			}

			// Check uniqueness of reader services client names
			var sdkDescriptions = new Dictionary<string, bool>();
			foreach (var c in rsClientsControl.ReaderServicesClients)
			{
				sdkDescriptions[c.Description.Trim().ToUpper().Replace("  ", " ")] = true;
			}
			if (sdkDescriptions.Count != rsClientsControl.ReaderServicesClients.Count)
			{
				errors.Add("[" + (errors.Count + 1) + "] Two or more Reader Services clients have the same description.");
			}

			// Check id publisher clients
			var ipTable = new Dictionary<string, bool>();
			var idpDescriptions = new Dictionary<string, bool>();
			// Address and description are checked separately, each with the same normalisation,
			// and each check adds at most one message however many clients clash.
			foreach (var client in idPublisherConfig.Clients)
			{
				ipTable[client.IPAddress.Trim().ToUpper().Replace("  ", " ")] = true;
				idpDescriptions[client.Description.Trim().ToUpper().Replace("  ", " ")] = true;
			}
			if (ipTable.Count != idPublisherConfig.Clients.Count)
			{
				errors.Add("[" + (errors.Count + 1) + "] Two or more IDPublisher clients have the same network address.");
			}
			if (idpDescriptions.Count != idPublisherConfig.Clients.Count)
			{
				errors.Add("[" + (errors.Count + 1) + "] Two or more IDPublisher clients have the same description.");
			}

			// Check uniqueness of users
			var userTable = new Dictionary<string, int>();
			foreach (var user in usersConfig.Users)
			{
				if (!userTable.ContainsKey(user.UserId))
				{
					userTable[user.UserId] = 0;
				}
				userTable[user.UserId]++;
			}

			foreach (var row in userTable)
			{
				if (row.Value > 1)
				{
					errors.Add("[" + (errors.Count + 1) + "] Two or more users have the following user ID: " + row.Key);
				}
			}

			// Collects each port number used by more than one of the six listening services; for
			// example 8080, 8080, 9000, 9001, 9002, 9003 yields only 8080.
			var intHash = new[] { pacsServiceConfig.ServerPort, rsClientsControl.XmlRpcApiPort, rsClientsControl.BinaryApiPort, rsClientsControl.JavelinApiPort, rsClientsControl.PamApiPort, idPublisherConfig.Port }
			.GroupBy(x => x)
			.Where(group => group.Count() > 1)
			.Select(group => group.Key);

			foreach (var port in intHash)
			{
				if (port != rsClientsControl.XmlRpcApiPort || port != idPublisherConfig.Port || port == pacsServiceConfig.ServerPort || port == rsClientsControl.BinaryApiPort || port == rsClientsControl.JavelinApiPort || port == rsClientsControl.PamApiPort)
				{
					errors.Add("[" + (errors.Count + 1) + "] Two or more services have the same port number: " + port);
				}
			}

			// ConflictsForm is disposed when the using block ends, after its dialog result has
			// been read.
			if (errors.Count == 0) return true;
			using (var conflicts = new ConflictsForm(errors))
			{
				return conflicts.ShowDialog(this) == DialogResult.OK;
			}
		}

		/// <summary>
		/// Validates and saves like OK but never sets DialogResult, so the dialog stays open;
		/// declined conflicts return without saving anything.
		/// </summary>
		private void buttonApply_Click(object sender, EventArgs e)
		{
			try
			{
				if (!IgnoreErrors())
				{
					return;
				}

				SaveChanges();
			}
			catch (Exception exception)
			{
				// The exception is shown and the dialog stays open for another attempt.
				ExceptionForm.Show(this, "Unexpected exception raised while validating application configuration", exception);
			}
		}

		private void tabControlConfig_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Moves focus to the next tab stop after the tab control, searching its nested
			// children and not wrapping around the form.
			SelectNextControl(tabControlConfig, true, true, true, false);
		}

		protected override void Dispose(bool disposing)
		{
			// Disposes the designer's components container only when called from Dispose rather
			// than a finalizer, and only when the container was created.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			buttonOk = new Button();
			buttonCancel = new Button();
			tabControlConfig = new TabControl();
			tabPageApplication = new TabPage();
			certificateMgrDbConfig = new CertificateMgrDbConfig();
			blacklistConfig = new ServerBlacklistConfig();
			mpxServerConfig = new MpxServerConfig();
			pacsServiceConfig = new PACSServiceConfig();
			tabPageUsers = new TabPage();
			usersConfig = new UsersConfig();
			tabPagePacs = new TabPage();
			pacsTabTableLayoutPanel = new TableLayoutPanel();
			pacsConfig = new PACSConfig();
			multiPACSConfig = new MultiPACSConfig();
			tabPagePacsContinued = new TabPage();
			pacsEventsConfig = new PacsEventsConfig();
			dataImportConfig = new DataImportConfig();
			tabPageCertificateValidation = new TabPage();
			tabPageTwicValidation = new TabPage();
			tabPageCertManager = new TabPage();
			certificateMgrParmsConfig = new CertificateMgrParmsConfig();
			tabPageAssuranceProfiles = new TabPage();
			assuranceProfilesControl = new AssuranceProfilesControl();
			tabPageReaderServices = new TabPage();
			rsClientsControl = new ReaderServicesClientListControl();
			tabPageIdPublisher = new TabPage();
			idPublisherConfig = new IdPublishConfig();
			tableLayoutPanel = new TableLayoutPanel();
			buttonApply = new Button();
			helpProvider = new HelpProvider();
			tabControlConfig.SuspendLayout();
			tabPageApplication.SuspendLayout();
			tabPageUsers.SuspendLayout();
			tabPagePacs.SuspendLayout();
			pacsTabTableLayoutPanel.SuspendLayout();
			tabPagePacsContinued.SuspendLayout();
			tabPageCertManager.SuspendLayout();
			tabPageAssuranceProfiles.SuspendLayout();
			tabPageReaderServices.SuspendLayout();
			tabPageIdPublisher.SuspendLayout();
			tableLayoutPanel.SuspendLayout();
			SuspendLayout();
			// 
			// buttonOk
			// 
			buttonOk.Dock = DockStyle.Right;
			buttonOk.Location = new System.Drawing.Point(466, 661);
			buttonOk.Name = "buttonOk";
			buttonOk.Size = new System.Drawing.Size(100, 23);
			buttonOk.TabIndex = 2;
			buttonOk.Text = "OK";
			buttonOk.UseVisualStyleBackColor = true;
			buttonOk.Click += buttonOk_Click;
			// 
			// buttonCancel
			// 
			buttonCancel.DialogResult = DialogResult.Cancel;
			buttonCancel.Dock = DockStyle.Left;
			buttonCancel.Location = new System.Drawing.Point(572, 661);
			buttonCancel.Name = "buttonCancel";
			buttonCancel.Size = new System.Drawing.Size(100, 23);
			buttonCancel.TabIndex = 3;
			buttonCancel.Text = "Cancel";
			buttonCancel.UseVisualStyleBackColor = true;
			// 
			// tabControlConfig
			// 
			tableLayoutPanel.SetColumnSpan(tabControlConfig, 3);
			tabControlConfig.Controls.Add(tabPageApplication);
			tabControlConfig.Controls.Add(tabPageUsers);
			tabControlConfig.Controls.Add(tabPagePacs);
			tabControlConfig.Controls.Add(tabPagePacsContinued);
			tabControlConfig.Controls.Add(tabPageCertificateValidation);
			tabControlConfig.Controls.Add(tabPageTwicValidation);
			tabControlConfig.Controls.Add(tabPageCertManager);
			tabControlConfig.Controls.Add(tabPageAssuranceProfiles);
			tabControlConfig.Controls.Add(tabPageReaderServices);
			tabControlConfig.Controls.Add(tabPageIdPublisher);
			tabControlConfig.Dock = DockStyle.Fill;
			helpProvider.SetHelpKeyword(tabControlConfig, "");
			helpProvider.SetHelpNavigator(tabControlConfig, HelpNavigator.Topic);
			tabControlConfig.HotTrack = true;
			tabControlConfig.Location = new System.Drawing.Point(3, 3);
			tabControlConfig.Margin = new Padding(0);
			tabControlConfig.Multiline = true;
			tabControlConfig.Name = "tabControlConfig";
			tabControlConfig.Padding = new System.Drawing.Point(3, 3);
			tabControlConfig.SelectedIndex = 0;
			helpProvider.SetShowHelp(tabControlConfig, true);
			tabControlConfig.Size = new System.Drawing.Size(778, 655);
			tabControlConfig.TabIndex = 0;
			tabControlConfig.SelectedIndexChanged += tabControlConfig_SelectedIndexChanged;
			// 
			// tabPageApplication
			// 
			tabPageApplication.AutoScroll = true;
			tabPageApplication.Controls.Add(certificateMgrDbConfig);
			tabPageApplication.Controls.Add(blacklistConfig);
			tabPageApplication.Controls.Add(mpxServerConfig);
			tabPageApplication.Controls.Add(pacsServiceConfig);
			helpProvider.SetHelpKeyword(tabPageApplication, "Form-Server-Configuration-Application-Tab.html");
			helpProvider.SetHelpNavigator(tabPageApplication, HelpNavigator.Topic);
			tabPageApplication.Location = new System.Drawing.Point(4, 22);
			tabPageApplication.Name = "tabPageApplication";
			tabPageApplication.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageApplication, true);
			tabPageApplication.Size = new System.Drawing.Size(770, 629);
			tabPageApplication.TabIndex = 7;
			tabPageApplication.Text = "Application";
			tabPageApplication.UseVisualStyleBackColor = true;
			// 
			// certificateMgrDbConfig
			// 
			certificateMgrDbConfig.AutoAddClients = false;
			certificateMgrDbConfig.AutoSize = true;
			certificateMgrDbConfig.ConnectionString = "";
			certificateMgrDbConfig.DataProvider = "";
			certificateMgrDbConfig.Dock = DockStyle.Top;
			certificateMgrDbConfig.EncryptDb = false;
			certificateMgrDbConfig.Location = new System.Drawing.Point(3, 426);
			certificateMgrDbConfig.Margin = new Padding(0);
			certificateMgrDbConfig.MinimumSize = new System.Drawing.Size(0, 98);
			certificateMgrDbConfig.Name = "certificateMgrDbConfig";
			certificateMgrDbConfig.Padding = new Padding(3);
			certificateMgrDbConfig.ReportsConnectionString = "";
			certificateMgrDbConfig.Size = new System.Drawing.Size(764, 192);
			certificateMgrDbConfig.StoreBiometrics = false;
			certificateMgrDbConfig.TabIndex = 2;
			// 
			// blacklistConfig
			// 
			blacklistConfig.AutoSize = true;
			blacklistConfig.Dock = DockStyle.Top;
			blacklistConfig.Location = new System.Drawing.Point(3, 317);
			blacklistConfig.Margin = new Padding(0);
			blacklistConfig.Name = "blacklistConfig";
			blacklistConfig.Padding = new Padding(3);
			blacklistConfig.Size = new System.Drawing.Size(764, 109);
			blacklistConfig.TabIndex = 3;
			// 
			// mpxServerConfig
			// 
			mpxServerConfig.AutoSize = true;
			mpxServerConfig.Dock = DockStyle.Top;
			mpxServerConfig.EnableMultiPacsConnection = false;
			mpxServerConfig.Framework = null;
			mpxServerConfig.Location = new System.Drawing.Point(3, 202);
			mpxServerConfig.Margin = new Padding(0);
			mpxServerConfig.MinimumSize = new System.Drawing.Size(0, 97);
			mpxServerConfig.MultiPacsServerAddress = "";
			mpxServerConfig.MultiPacsServerPortNumber = 0;
			mpxServerConfig.Name = "mpxServerConfig";
			mpxServerConfig.Padding = new Padding(3);
			mpxServerConfig.Size = new System.Drawing.Size(764, 115);
			mpxServerConfig.TabIndex = 1;
			// 
			// pacsServiceConfig
			// 
			pacsServiceConfig.AutoSize = true;
			pacsServiceConfig.Dock = DockStyle.Top;
			pacsServiceConfig.EnableInteractions = true;
			pacsServiceConfig.EnableIpConfig = true;
			pacsServiceConfig.EnableSslConfig = true;
			pacsServiceConfig.Location = new System.Drawing.Point(3, 3);
			pacsServiceConfig.Margin = new Padding(0);
			pacsServiceConfig.MinimumSize = new System.Drawing.Size(100, 186);
			pacsServiceConfig.Name = "pacsServiceConfig";
			pacsServiceConfig.ServerPort = 0;
			pacsServiceConfig.ServerUrl = "";
			pacsServiceConfig.Size = new System.Drawing.Size(764, 199);
			pacsServiceConfig.SslCertificate = "";
			pacsServiceConfig.SslPassword = "";
			pacsServiceConfig.TabIndex = 0;
			pacsServiceConfig.UseSsl = false;
			//
			// tabPageUsers
			// 
			tabPageUsers.AutoScroll = true;
			tabPageUsers.Controls.Add(usersConfig);
			helpProvider.SetHelpKeyword(tabPageUsers, "Form-Server-Configuration-Users-Tab.html");
			helpProvider.SetHelpNavigator(tabPageUsers, HelpNavigator.Topic);
			tabPageUsers.Location = new System.Drawing.Point(4, 22);
			tabPageUsers.Name = "tabPageUsers";
			tabPageUsers.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageUsers, true);
			tabPageUsers.Size = new System.Drawing.Size(770, 629);
			tabPageUsers.TabIndex = 3;
			tabPageUsers.Text = "Users";
			tabPageUsers.UseVisualStyleBackColor = true;
			// 
			// usersConfig
			// 
			usersConfig.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			usersConfig.Dock = DockStyle.Fill;
			usersConfig.Location = new System.Drawing.Point(3, 3);
			usersConfig.Margin = new Padding(0);
			usersConfig.Name = "usersConfig";
			usersConfig.Padding = new Padding(3);
			usersConfig.Size = new System.Drawing.Size(764, 623);
			usersConfig.TabIndex = 0;
			// 
			// tabPagePacs
			// 
			tabPagePacs.AutoScroll = true;
			tabPagePacs.Controls.Add(pacsTabTableLayoutPanel);
			helpProvider.SetHelpKeyword(tabPagePacs, "PACS-Tab.html");
			helpProvider.SetHelpNavigator(tabPagePacs, HelpNavigator.Topic);
			tabPagePacs.Location = new System.Drawing.Point(4, 22);
			tabPagePacs.Name = "tabPagePacs";
			tabPagePacs.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPagePacs, true);
			tabPagePacs.Size = new System.Drawing.Size(770, 629);
			tabPagePacs.TabIndex = 4;
			tabPagePacs.Text = "PACS";
			tabPagePacs.UseVisualStyleBackColor = true;
			// 
			// pacsTabTableLayoutPanel
			// 
			pacsTabTableLayoutPanel.AutoSize = true;
			pacsTabTableLayoutPanel.ColumnCount = 1;
			pacsTabTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			pacsTabTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
			pacsTabTableLayoutPanel.Controls.Add(pacsConfig, 0, 1);
			pacsTabTableLayoutPanel.Controls.Add(multiPACSConfig, 0, 0);
			pacsTabTableLayoutPanel.Dock = DockStyle.Fill;
			pacsTabTableLayoutPanel.GrowStyle = TableLayoutPanelGrowStyle.FixedSize;
			pacsTabTableLayoutPanel.Location = new System.Drawing.Point(3, 3);
			pacsTabTableLayoutPanel.Name = "pacsTabTableLayoutPanel";
			pacsTabTableLayoutPanel.RowCount = 2;
			pacsTabTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
			pacsTabTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
			pacsTabTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
			pacsTabTableLayoutPanel.Size = new System.Drawing.Size(764, 623);
			pacsTabTableLayoutPanel.TabIndex = 6;
			// 
			// pacsConfig
			// 
			pacsConfig.Dock = DockStyle.Fill;
			pacsConfig.Location = new System.Drawing.Point(0, 20);
			pacsConfig.Margin = new Padding(0);
			pacsConfig.Name = "pacsConfig";
			pacsConfig.Padding = new Padding(3);
			pacsConfig.Size = new System.Drawing.Size(764, 603);
			pacsConfig.TabIndex = 1;
			pacsConfig.TemplateFile = "";
			// 
			// multiPACSConfig
			// 
			multiPACSConfig.Dock = DockStyle.Fill;
			multiPACSConfig.Location = new System.Drawing.Point(0, 0);
			multiPACSConfig.Margin = new Padding(0);
			multiPACSConfig.Name = "multiPACSConfig";
			multiPACSConfig.Padding = new Padding(3);
			multiPACSConfig.Size = new System.Drawing.Size(764, 20);
			multiPACSConfig.TabIndex = 0;
			// 
			// tabPagePacsContinued
			// 
			tabPagePacsContinued.AutoScroll = true;
			tabPagePacsContinued.Controls.Add(pacsEventsConfig);
			tabPagePacsContinued.Controls.Add(dataImportConfig);
			helpProvider.SetHelpKeyword(tabPagePacsContinued, "Pacs-Continued-Tab.html");
			helpProvider.SetHelpNavigator(tabPagePacsContinued, HelpNavigator.Topic);
			tabPagePacsContinued.Location = new System.Drawing.Point(4, 22);
			tabPagePacsContinued.Name = "tabPagePacsContinued";
			tabPagePacsContinued.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPagePacsContinued, true);
			tabPagePacsContinued.Size = new System.Drawing.Size(770, 629);
			tabPagePacsContinued.TabIndex = 13;
			tabPagePacsContinued.Text = "PACS (Cont.)";
			tabPagePacsContinued.UseVisualStyleBackColor = true;
			// 
			// pacsEventsConfig
			// 
			pacsEventsConfig.AutoSize = true;
			pacsEventsConfig.Dock = DockStyle.Top;
			pacsEventsConfig.Location = new System.Drawing.Point(3, 224);
			pacsEventsConfig.Margin = new Padding(0);
			pacsEventsConfig.Name = "pacsEventsConfig";
			pacsEventsConfig.Padding = new Padding(3, 0, 3, 3);
			pacsEventsConfig.Size = new System.Drawing.Size(764, 220);
			pacsEventsConfig.TabIndex = 3;
			// 
			// dataImportConfig
			// 
			dataImportConfig.AutoSize = true;
			dataImportConfig.Dock = DockStyle.Top;
			dataImportConfig.Location = new System.Drawing.Point(3, 3);
			dataImportConfig.Margin = new Padding(0);
			dataImportConfig.Name = "dataImportConfig";
			dataImportConfig.Padding = new Padding(3, 3, 3, 0);
			dataImportConfig.Size = new System.Drawing.Size(764, 221);
			dataImportConfig.TabIndex = 2;
			// 
			// tabPageCertificateValidation
			// 
			tabPageCertificateValidation.AutoScroll = true;
			helpProvider.SetHelpKeyword(tabPageCertificateValidation, "Server-Configuration-Form-Certificate-Validation-Tab.html");
			helpProvider.SetHelpNavigator(tabPageCertificateValidation, HelpNavigator.Topic);
			helpProvider.SetHelpString(tabPageCertificateValidation, "");
			tabPageCertificateValidation.Location = new System.Drawing.Point(4, 22);
			tabPageCertificateValidation.Name = "tabPageCertificateValidation";
			tabPageCertificateValidation.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageCertificateValidation, true);
			tabPageCertificateValidation.Size = new System.Drawing.Size(770, 629);
			tabPageCertificateValidation.TabIndex = 11;
			tabPageCertificateValidation.Text = "Certificate Validation";
			tabPageCertificateValidation.UseVisualStyleBackColor = true;
			// 
			// tabPageTwicValidation
			// 
			tabPageTwicValidation.AutoScroll = true;
			helpProvider.SetHelpKeyword(tabPageTwicValidation, "Server-Configuration-Form-TWIC-CCL-Validation-Tab.html");
			helpProvider.SetHelpNavigator(tabPageTwicValidation, HelpNavigator.Topic);
			helpProvider.SetHelpString(tabPageTwicValidation, "");
			tabPageTwicValidation.Location = new System.Drawing.Point(4, 22);
			tabPageTwicValidation.Name = "tabPageTwicValidation";
			tabPageTwicValidation.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageTwicValidation, true);
			tabPageTwicValidation.Size = new System.Drawing.Size(770, 629);
			tabPageTwicValidation.TabIndex = 12;
			tabPageTwicValidation.Text = "TWIC CCL Validation";
			tabPageTwicValidation.UseVisualStyleBackColor = true;
			// 
			// tabPageCertManager
			// 
			tabPageCertManager.AutoScroll = true;
			tabPageCertManager.Controls.Add(certificateMgrParmsConfig);
			helpProvider.SetHelpKeyword(tabPageCertManager, "Certificate-Manager-Tab.html");
			helpProvider.SetHelpNavigator(tabPageCertManager, HelpNavigator.Topic);
			tabPageCertManager.Location = new System.Drawing.Point(4, 22);
			tabPageCertManager.Name = "tabPageCertManager";
			tabPageCertManager.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageCertManager, true);
			tabPageCertManager.Size = new System.Drawing.Size(770, 629);
			tabPageCertManager.TabIndex = 6;
			tabPageCertManager.Text = "Certificate Manager";
			tabPageCertManager.UseVisualStyleBackColor = true;
			// 
			// certificateMgrParmsConfig
			// 
			certificateMgrParmsConfig.Dock = DockStyle.Top;
			certificateMgrParmsConfig.Location = new System.Drawing.Point(3, 3);
			certificateMgrParmsConfig.Margin = new Padding(0);
			certificateMgrParmsConfig.Name = "certificateMgrParmsConfig";
			certificateMgrParmsConfig.Size = new System.Drawing.Size(764, 467);
			certificateMgrParmsConfig.TabIndex = 0;
			// 
			// tabPageAssuranceProfiles
			// 
			tabPageAssuranceProfiles.Controls.Add(assuranceProfilesControl);
			helpProvider.SetHelpKeyword(tabPageAssuranceProfiles, "Assurance-Profiles-Tab.html");
			helpProvider.SetHelpNavigator(tabPageAssuranceProfiles, HelpNavigator.Topic);
			tabPageAssuranceProfiles.Location = new System.Drawing.Point(4, 22);
			tabPageAssuranceProfiles.Name = "tabPageAssuranceProfiles";
			tabPageAssuranceProfiles.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageAssuranceProfiles, true);
			tabPageAssuranceProfiles.Size = new System.Drawing.Size(770, 629);
			tabPageAssuranceProfiles.TabIndex = 14;
			tabPageAssuranceProfiles.Text = "Assurance Profiles";
			tabPageAssuranceProfiles.UseVisualStyleBackColor = true;
			// 
			// assuranceProfilesControl
			// 
			assuranceProfilesControl.Dock = DockStyle.Fill;
			assuranceProfilesControl.Location = new System.Drawing.Point(3, 3);
			assuranceProfilesControl.Name = "assuranceProfilesControl";
			assuranceProfilesControl.Padding = new Padding(3);
			assuranceProfilesControl.Size = new System.Drawing.Size(764, 623);
			assuranceProfilesControl.TabIndex = 0;
			// 
			// tabPageReaderServices
			// 
			tabPageReaderServices.Controls.Add(rsClientsControl);
			helpProvider.SetHelpKeyword(tabPageReaderServices, "Reader-Services-Tab.html");
			helpProvider.SetHelpNavigator(tabPageReaderServices, HelpNavigator.Topic);
			tabPageReaderServices.Location = new System.Drawing.Point(4, 22);
			tabPageReaderServices.Name = "tabPageReaderServices";
			tabPageReaderServices.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageReaderServices, true);
			tabPageReaderServices.Size = new System.Drawing.Size(770, 629);
			tabPageReaderServices.TabIndex = 15;
			tabPageReaderServices.Text = "Reader Services";
			tabPageReaderServices.UseVisualStyleBackColor = true;
			// 
			// rsClientsControl
			// 
			rsClientsControl.Dock = DockStyle.Fill;
			rsClientsControl.Location = new System.Drawing.Point(3, 3);
			rsClientsControl.Name = "rsClientsControl";
			rsClientsControl.Size = new System.Drawing.Size(764, 623);
			rsClientsControl.TabIndex = 0;
			// 
			// tabPageIdPublisher
			// 
			tabPageIdPublisher.Controls.Add(idPublisherConfig);
			helpProvider.SetHelpKeyword(tabPageIdPublisher, "IDPublisher-Tab.html");
			helpProvider.SetHelpNavigator(tabPageIdPublisher, HelpNavigator.Topic);
			tabPageIdPublisher.Location = new System.Drawing.Point(4, 22);
			tabPageIdPublisher.Name = "tabPageIdPublisher";
			tabPageIdPublisher.Padding = new Padding(3);
			helpProvider.SetShowHelp(tabPageIdPublisher, true);
			tabPageIdPublisher.Size = new System.Drawing.Size(770, 629);
			tabPageIdPublisher.TabIndex = 9;
			tabPageIdPublisher.Text = "IDPublisher";
			tabPageIdPublisher.UseVisualStyleBackColor = true;
			// 
			// idPublisherConfig
			// 
			idPublisherConfig.Dock = DockStyle.Fill;
			idPublisherConfig.Location = new System.Drawing.Point(3, 3);
			idPublisherConfig.Margin = new Padding(0);
			idPublisherConfig.Name = "idPublisherConfig";
			idPublisherConfig.Size = new System.Drawing.Size(764, 623);
			idPublisherConfig.TabIndex = 0;
			// 
			// tableLayoutPanel
			// 
			tableLayoutPanel.ColumnCount = 3;
			tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			tableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel.Controls.Add(buttonCancel, 1, 1);
			tableLayoutPanel.Controls.Add(tabControlConfig, 0, 0);
			tableLayoutPanel.Controls.Add(buttonOk, 0, 1);
			tableLayoutPanel.Controls.Add(buttonApply, 2, 1);
			tableLayoutPanel.Dock = DockStyle.Fill;
			tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
			tableLayoutPanel.Margin = new Padding(0);
			tableLayoutPanel.Name = "tableLayoutPanel";
			tableLayoutPanel.Padding = new Padding(3);
			tableLayoutPanel.RowCount = 2;
			tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
			tableLayoutPanel.RowStyles.Add(new RowStyle());
			tableLayoutPanel.Size = new System.Drawing.Size(784, 690);
			tableLayoutPanel.TabIndex = 0;
			// 
			// buttonApply
			// 
			buttonApply.Location = new System.Drawing.Point(678, 661);
			buttonApply.Name = "buttonApply";
			buttonApply.Size = new System.Drawing.Size(100, 23);
			buttonApply.TabIndex = 4;
			buttonApply.Text = "Apply";
			buttonApply.UseVisualStyleBackColor = true;
			buttonApply.Click += buttonApply_Click;
			// 
			// ServerConfiguration
			// 
			AcceptButton = buttonOk;
			AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			AutoScaleMode = AutoScaleMode.Dpi;
			AutoSize = true;
			CancelButton = buttonCancel;
			ClientSize = new System.Drawing.Size(784, 690);
			ControlBox = false;
			Controls.Add(tableLayoutPanel);
			FormBorderStyle = FormBorderStyle.SizableToolWindow;
			helpProvider.SetHelpKeyword(this, "Server-Configuration-Form.html");
			helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "ServerConfiguration";
			helpProvider.SetShowHelp(this, true);
			ShowIcon = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			Text = "Server Configuration";
			Load += ServerConfiguration_Load;
			tabControlConfig.ResumeLayout(false);
			tabPageApplication.ResumeLayout(false);
			tabPageApplication.PerformLayout();
			tabPageUsers.ResumeLayout(false);
			tabPagePacs.ResumeLayout(false);
			tabPagePacs.PerformLayout();
			pacsTabTableLayoutPanel.ResumeLayout(false);
			tabPagePacsContinued.ResumeLayout(false);
			tabPagePacsContinued.PerformLayout();
			tabPageCertManager.ResumeLayout(false);
			tabPageAssuranceProfiles.ResumeLayout(false);
			tabPageReaderServices.ResumeLayout(false);
			tabPageIdPublisher.ResumeLayout(false);
			tableLayoutPanel.ResumeLayout(false);
			ResumeLayout(false);

		}

		#endregion

		/// <summary>
		/// Cache behind PACSCapabilities; null until its first read, then fixed for the form's
		/// lifetime.
		/// </summary>
		private IList<PacsCapability> mPacsCapabilities;
		/// <summary>
		/// Cache behind PkiBlacklistControl; stays null when the PKI plugin cannot be resolved.
		/// </summary>
		private BlacklistControlBase pkiBlacklistControl;
		/// <summary>
		/// Cache behind TwicCclBlacklistControl; stays null when the TWIC CCL plugin cannot be
		/// resolved.
		/// </summary>
		private BlacklistControlBase twicCclBlacklistControl;
		/// <summary>
		/// Set by SaveChanges and never cleared, so it accumulates across repeated Apply and OK
		/// clicks.
		/// </summary>
		private bool restartNeeded;
		/// <summary>
		/// Designer component container released in Dispose when non-null.
		/// </summary>
		private IContainer components;
		private Button buttonOk;
		private Button buttonCancel;
		private TabControl tabControlConfig;
		private TabPage tabPageUsers;
		private UsersConfig usersConfig;
		private TabPage tabPagePacs;
		private PACSConfig pacsConfig;
		private TabPage tabPageCertManager;
		private CertificateMgrParmsConfig certificateMgrParmsConfig;
		private TabPage tabPageApplication;
		private PACSServiceConfig pacsServiceConfig;
		private CertificateMgrDbConfig certificateMgrDbConfig;
		private DataImportConfig dataImportConfig;
		private TabPage tabPageIdPublisher;
		private IdPublishConfig idPublisherConfig;
		private MultiPACSConfig multiPACSConfig;
		private PacsEventsConfig pacsEventsConfig;
		private MpxServerConfig mpxServerConfig;
		private TableLayoutPanel tableLayoutPanel;
		private TableLayoutPanel pacsTabTableLayoutPanel;
		private Button buttonApply;
		private HelpProvider helpProvider;
		private TabPage tabPageCertificateValidation;
		private TabPage tabPageTwicValidation;
		private ServerBlacklistConfig blacklistConfig;
		private TabPage tabPagePacsContinued;
		private TabPage tabPageAssuranceProfiles;
		private AssuranceProfilesControl assuranceProfilesControl;
		private TabPage tabPageReaderServices;
		private ReaderServicesClientListControl rsClientsControl;
	}
}
