/*
 * Loads the current client settings from the application framework into the tab controls when the
 * dialog opens, and writes them back when OK or Apply is pressed. Either button first builds a new
 * configuration object from the controls in SaveChanges, then checks it for duplicate user IDs in
 * IgnoreErrors, and only then copies it into the framework's client configuration and saves it in
 * CommitClientConfiguration. The PKI and TWIC CCL blacklist controls come from plugins loaded by
 * assembly path and are kept in fields once found. The same control instances are therefore placed
 * on their tabs at load and read again when saving. OK also writes each enabled blacklist
 * control's own settings and closes the dialog, while Apply commits only the client configuration
 * and keeps it open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    public partial class ClientConfigurationForm : Form
    {
        /// <summary>
        /// Source of the settings read at load, the object written on commit, the config serializer
        /// used by the blacklist controls, and the list of available blacklist plugins.
        /// </summary>
        readonly IApplicationFramework _appFramework;

        public ClientConfigurationForm (IApplicationFramework appFramework)
        {
            InitializeComponent();

            _appFramework = appFramework;

            // The help keywords assigned to the form and its tabs in InitializeComponent are topic
            // names looked up in this namespace, so it must be set after that call.
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        } /* ClientConfigurationForm */

        private void ClientConfigurationForm_Load(object sender, EventArgs e)
        {
            // Height is captured before the Show flags change, so the change in the parameters
            // control's height can be measured afterwards.
            int lastHeight = clientParametersControl.Height;

            clientParametersControl.PromptCardholderForPin    = _appFramework.ClientConfiguration.UsePin;
            clientParametersControl.PromptOperatorToRegister  = _appFramework.ClientConfiguration.PromptForRegistration;
            clientParametersControl.SaveAuditRecordsToServer  = _appFramework.ClientConfiguration.SendAuditRecordToServer;

            clientParametersControl.ShowPromptOperatorToRegister             = true;
            clientParametersControl.ShowSaveAuditRecordsToServer             = true;
            clientParametersControl.ShowSynchronizeWithServerOnStartup       = false;

            // Moves the panel by the height change of the parameters control: 77 before and 100
            // after moves it down 23 pixels, and a shrink moves it up.
            applicationTableLayoutPanel.Location = new Point(applicationTableLayoutPanel.Location.X, applicationTableLayoutPanel.Location.Y + clientParametersControl.Height - lastHeight);

            twicModeConfig.TwicMode               = _appFramework.ClientConfiguration.TwicMode;
            twicModeConfig.LookupTwicPersonData   = _appFramework.ClientConfiguration.LookupTwicPersonData;
            twicModeConfig.RequirePersonData      = _appFramework.ClientConfiguration.RequirePersonData;
            twicModeConfig.ReadPivCert            = _appFramework.ClientConfiguration.ReadPivCert;

            // Interactions are enabled, but the capture device, match threshold and reader
            // selectors are hidden, so this tab edits only verification and retry settings.
            fingerprintConfig.EnableInteractions               = true;
            fingerprintConfig.ShowFingerprintCaptureDevice     = false;
            fingerprintConfig.ShowFingerprintMatchThreshold    = false;
            fingerprintConfig.ShowSmartcardReader              = false;

            fingerprintConfig.EnableFingerprintVerification      = _appFramework.ClientConfiguration.VerifyFingerprintImage;
            fingerprintConfig.FingerprintMatchRetries            = _appFramework.ClientConfiguration.FingerprintMatchRetries;
            fingerprintConfig.LimitFingerprintMatchRetries       = _appFramework.ClientConfiguration.LimitFingerprintMatchRetries;

            // An empty current user ID is passed before the list, and the list comes from the
            // framework's current client configuration.
            usersConfig.CurrentUserId = string.Empty;
            usersConfig.HideApplicationOptions = false;
            usersConfig.Users = _appFramework.ClientConfiguration.Users;

            // The "client." prefix scopes the blacklist controls' keys in the shared serializer.
            // buttonOk_Click builds a wrapper with the same prefix, so reads and writes address
            // the same entries.
            ConfigurationSerializerWrapper configSerializer = new ConfigurationSerializerWrapper("client.", _appFramework.ConfigSerializer);

            // The first read of PkiBlacklistControl may load the plugin. It is null when no
            // available plugin has the PKI path or the plugin yields no control, and the tab then
            // stays empty.
            if (PkiBlacklistControl != null)
            {
                tabPageCertificateValidation.Controls.Add(PkiBlacklistControl);

                PkiBlacklistControl.Dock = DockStyle.Fill;
                PkiBlacklistControl.BlacklistEnabled = PkiBlacklistConfigured;
                PkiBlacklistControl.ReadBlacklistConfig(configSerializer);
            }

            if (TwicCclBlacklistControl != null)
            {
                tabPageTwicCclValidation.Controls.Add(TwicCclBlacklistControl);

                // While the control reports a download in progress, OK, Apply and Cancel are all
                // disabled so the dialog cannot be committed or dismissed through them.
                // DownloadCompleted enables all three again.
                TwicCclBlacklistControl.DownloadStarted += (object o, EventArgs args) => buttonOk.Enabled = buttonApply.Enabled = buttonCancel.Enabled = false;
                TwicCclBlacklistControl.DownloadCompleted += (object o, EventArgs args) => buttonOk.Enabled = buttonApply.Enabled = buttonCancel.Enabled = true;

                TwicCclBlacklistControl.Dock = DockStyle.Fill;
                TwicCclBlacklistControl.BlacklistEnabled = TwicCclBlacklistConfigured;
                TwicCclBlacklistControl.ReadBlacklistConfig(configSerializer);
            }

            cardOptionsConfig1.CardOptions = _appFramework.ClientConfiguration.CardOptions;

            filesConfig.SendFiles = _appFramework.ClientConfiguration.SendFiles;
            filesConfig.SendLogs  = _appFramework.ClientConfiguration.SendLogs;
            filesConfig.Directories = _appFramework.ClientConfiguration.Directories;

            // Called directly so focus moves off the tab control at load exactly as it does on
            // every tab switch.
            tabControlConfig_SelectedIndexChanged(tabControlConfig, EventArgs.Empty);
        }

        /// <summary>
        /// Each read calls DynamicLoader.Load again. PkiBlacklistControl keeps the resulting
        /// control, so later reads avoid this once a control has been obtained.
        /// </summary>
        private IBlacklistPlugin PkiBlacklist
        {
            get { return PkiBlacklistConfig != null ? DynamicLoader.Load<IBlacklistPlugin>(PkiBlacklistConfig.AssemblyPath) : null; }
        }

        private IBlacklistPluginConfiguration PkiBlacklistConfig
        {
            // Exact, case-sensitive match on the file name among the framework's available
            // plugins. The first match wins, and the result is null when none match.
            get { return _appFramework.Configuration.BlacklistPlugins.FirstOrDefault(e => e.AssemblyPath == "PKI Plugin.dll"); }
        }

        private bool PkiBlacklistConfigured
        {
            // True when the client's currently configured plugins include this path. It seeds the
            // control's enabled state at load, while SaveChanges decides the saved state from the
            // control.
            get { return _appFramework.ClientConfiguration.ConfiguredBlacklistPlugins.Where(e => e.AssemblyPath == "PKI Plugin.dll").Count() > 0; }
        }

        /// <summary>
        /// Stays null, and is looked up again on the next access, whenever no plugin or control is
        /// found.
        /// </summary>
        private Evsator.Application.Framework.BlacklistControlBase pkiBlacklistControl;

        public Evsator.Application.Framework.BlacklistControlBase PkiBlacklistControl
        {
            get
            {
                if (pkiBlacklistControl == null)
                    pkiBlacklistControl = (PkiBlacklist != null) ? PkiBlacklist.BlacklistControl : null;
                return pkiBlacklistControl;
            }
        }

        private IBlacklistPlugin TwicCclBlacklist
        {
            // Same lookup as PkiBlacklist, keyed on the TWIC CCL assembly path.
            get { return TwicCclBlacklistConfig != null ? DynamicLoader.Load<IBlacklistPlugin>(TwicCclBlacklistConfig.AssemblyPath) : null; }
        }

        private IBlacklistPluginConfiguration TwicCclBlacklistConfig
        {
            get { return _appFramework.Configuration.BlacklistPlugins.FirstOrDefault(e => e.AssemblyPath == "TWIC CCL Plugin.dll"); }
        }

        private bool TwicCclBlacklistConfigured
        {
            get { return _appFramework.ClientConfiguration.ConfiguredBlacklistPlugins.Where(e => e.AssemblyPath == "TWIC CCL Plugin.dll").Count() > 0; }
        }

        private Evsator.Application.Framework.BlacklistControlBase twicCclBlacklistControl;

        public Evsator.Application.Framework.BlacklistControlBase TwicCclBlacklistControl
        {
            get
            {
                if (twicCclBlacklistControl == null)
                    twicCclBlacklistControl = (TwicCclBlacklist != null) ? TwicCclBlacklist.BlacklistControl : null;
                return twicCclBlacklistControl;
            }
        }

        /// <summary>
        /// Builds a separate object from the controls without touching the framework's state, so a
        /// rejection in IgnoreErrors leaves the live configuration unchanged.
        /// </summary>
        private IClientConfiguration SaveChanges ()
        {
            IClientConfiguration configuration = new ClientConfigurationObject();

            // The new object's Users list is emptied before copying so that only the users shown
            // in the control are kept.
            configuration.Users.Clear();

            foreach(IUser usrConfig in usersConfig.Users)
                configuration.Users.Add(usrConfig);

            List<IBlacklistPluginConfiguration> pluginConfigs = new List<IBlacklistPluginConfiguration>();

            // Only plugins whose control is enabled are recorded. With PKI enabled and TWIC CCL
            // disabled, the list has one entry and certificate handling is turned on.
            if ((PkiBlacklistControl != null) && PkiBlacklistControl.BlacklistEnabled)
                pluginConfigs.Add(PkiBlacklistConfig);

            if ((TwicCclBlacklistControl != null) && TwicCclBlacklistControl.BlacklistEnabled)
                pluginConfigs.Add(TwicCclBlacklistConfig);

            configuration.ConfiguredBlacklistPlugins   = pluginConfigs;
            configuration.EnableCertificateHandling    = pluginConfigs.Count > 0;
            configuration.CardOptions                  = cardOptionsConfig1.CardOptions;
            configuration.VerifyFingerprintImage       = fingerprintConfig.EnableFingerprintVerification;
            configuration.FingerprintMatchRetries      = fingerprintConfig.FingerprintMatchRetries;
            configuration.LimitFingerprintMatchRetries = fingerprintConfig.LimitFingerprintMatchRetries;
            configuration.UsePin                       = clientParametersControl.PromptCardholderForPin;
            configuration.PromptForRegistration        = clientParametersControl.PromptOperatorToRegister;
            configuration.SendAuditRecordToServer      = clientParametersControl.SaveAuditRecordsToServer;

            configuration.TwicMode              = twicModeConfig.TwicMode;
            configuration.LookupTwicPersonData  = twicModeConfig.LookupTwicPersonData;
            configuration.RequirePersonData     = twicModeConfig.RequirePersonData;
            configuration.ReadPivCert           = twicModeConfig.ReadPivCert;

            configuration.SendFiles             = filesConfig.SendFiles;
            configuration.SendLogs              = filesConfig.SendLogs;
            configuration.Directories           = filesConfig.Directories;

            return configuration;
        }

        /// <summary>
        /// Copies each value into the framework's existing configuration object instead of
        /// replacing it. Users are cleared and refilled, so the same list instance is kept.
        /// </summary>
        private void CommitClientConfiguration(IClientConfiguration configuration)
        {
            _appFramework.ClientConfiguration.EnableCertificateHandling      = configuration.EnableCertificateHandling;
            _appFramework.ClientConfiguration.Users.Clear();
            foreach (IUser usrConfig in configuration.Users)
                _appFramework.ClientConfiguration.Users.Add(usrConfig);
            _appFramework.ClientConfiguration.ConfiguredBlacklistPlugins     = configuration.ConfiguredBlacklistPlugins;
            _appFramework.ClientConfiguration.CardOptions                    = configuration.CardOptions;
            _appFramework.ClientConfiguration.VerifyFingerprintImage         = configuration.VerifyFingerprintImage;
            _appFramework.ClientConfiguration.FingerprintMatchRetries        = configuration.FingerprintMatchRetries;
            _appFramework.ClientConfiguration.LimitFingerprintMatchRetries   = configuration.LimitFingerprintMatchRetries;
            _appFramework.ClientConfiguration.UsePin                         = configuration.UsePin;
            _appFramework.ClientConfiguration.PromptForRegistration          = configuration.PromptForRegistration;
            _appFramework.ClientConfiguration.SendAuditRecordToServer        = configuration.SendAuditRecordToServer;
            _appFramework.ClientConfiguration.TwicMode                       = configuration.TwicMode;
            _appFramework.ClientConfiguration.LookupTwicPersonData           = configuration.LookupTwicPersonData;
            _appFramework.ClientConfiguration.RequirePersonData              = configuration.RequirePersonData;
            _appFramework.ClientConfiguration.ReadPivCert                    = configuration.ReadPivCert;
            _appFramework.ClientConfiguration.SendFiles                      = configuration.SendFiles;
            _appFramework.ClientConfiguration.SendLogs                       = configuration.SendLogs;
            _appFramework.ClientConfiguration.Directories                    = configuration.Directories;

            // Saving happens before directories are created. An exception from directory creation
            // therefore arrives after the settings are saved and is reported by the calling button
            // handler.
            _appFramework.ClientConfiguration.Save();

            // Create any Directories that don't exist
            foreach (string directory in _appFramework.ClientConfiguration.Directories)
            {
                // Relative entries resolve under the application directory, and Path.Combine
                // returns an absolute entry unchanged.
                string directoryPath = System.IO.Path.Combine(AppFramework.ApplicationDirectory, directory);

                if (!System.IO.Directory.Exists(directoryPath))
                    System.IO.Directory.CreateDirectory(directoryPath);
            }
        }

        /// <summary>
        /// Counts how often each user ID occurs. For IDs "a", "b", "a", the counts are a=2 and b=1,
        /// which gives one message "[1] Two or more users have the following user ID: a". Returns
        /// true when there are no conflicts, or when the operator closes ConflictsForm with OK.
        /// </summary>
        private bool IgnoreErrors (IClientConfiguration configuration)
        {
            IList<string> errors = new List<string>();

            IDictionary<string, int> userIds = new Dictionary<string, int>();
            foreach (IUser usr in configuration.Users)
            {
                if (!userIds.ContainsKey(usr.UserId))
                    userIds[usr.UserId] = 0;
                userIds[usr.UserId]++;
            }
            foreach (KeyValuePair<string, int> kvp in userIds)
            {
                if (kvp.Value != 1)
                    errors.Add(string.Concat("[", errors.Count + 1, "] Two or more users have the following user ID: ", kvp.Key));
            }

            // With no conflicts, no dialog is shown.
            if (errors.Count == 0) return true;
            using (var conflicts = new ConflictsForm(errors))
                return conflicts.ShowDialog(this) == DialogResult.OK;
        }

        /// <summary>
        /// Steps run in this order: build, validate, commit, write the blacklist settings, then
        /// close with OK. If validation is rejected, the dialog stays open. On an exception, the
        /// error is reported and the dialog closes as cancelled, but anything already committed
        /// stays saved.
        /// </summary>
        private void buttonOk_Click(object sender, EventArgs e)
        {
            try
            {
                IClientConfiguration configuration = SaveChanges();

                if (IgnoreErrors(configuration))
                {
                    CommitClientConfiguration(configuration);

                    ConfigurationSerializerWrapper configSerializer = new ConfigurationSerializerWrapper("client.", _appFramework.ConfigSerializer);

                    // Only enabled controls write their settings, which matches the plugins
                    // SaveChanges recorded as configured.
                    if ((PkiBlacklistControl != null) && PkiBlacklistControl.BlacklistEnabled)
                        PkiBlacklistControl.WriteBlacklistConfig(configSerializer);

                    if ((TwicCclBlacklistControl != null) && TwicCclBlacklistControl.BlacklistEnabled)
                        TwicCclBlacklistControl.WriteBlacklistConfig(configSerializer);

                    DialogResult = DialogResult.OK;
                } /* configuration */
            }
            catch (Exception exception)
            {
                ExceptionForm.Show(this, "Unexpected exception raised while validating client configuration", exception);

                DialogResult = DialogResult.Cancel;
            } /* try...catch */
        } /* buttonOk_Click */

        /// <summary>
        /// Follows the same build, validate and commit path as OK. It writes no blacklist settings
        /// and leaves DialogResult unset, so the dialog stays open.
        /// </summary>
        private void buttonApply_Click (object sender, EventArgs e)
        {
            try
            {
                IClientConfiguration configuration = SaveChanges();

                if (IgnoreErrors(configuration))
                {
                    CommitClientConfiguration(configuration);
                } /* configuration */
            }
            catch (Exception exception)
            {
                // Unlike OK, an exception here only reports the error and leaves the dialog open.
                ExceptionForm.Show(this, "Unexpected exception raised while validating client configuration", exception);
            } /* try...catch */
        } /* buttonApply_Click */

        private void tabControlConfig_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Moves focus forward from the tab control to the next tab-stop control in tab order,
            // including nested controls, without wrapping.
            SelectNextControl(tabControlConfig, true, true, true, false);
        }
    }
}
