using System;
using System.Windows.Forms;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// The settings panel a blacklist plug-in hands to the configuration forms
    /// (IBlacklistPlugin.BlacklistControl). The form reads the plug-in's settings into it, and writes
    /// them back when the blacklist is enabled.
    /// </summary>
    public abstract class BlacklistControlBase : UserControl
    {
        /// <summary>Raised when the control starts a blacklist download.</summary>
        public event EventHandler DownloadStarted;

        /// <summary>Raised when a download started by the control has ended.</summary>
        public event EventHandler DownloadCompleted;

        private readonly CheckBox enabledCheckBox = new CheckBox { Text = "Enabled", Dock = DockStyle.Top };

        protected BlacklistControlBase()
        {
            Controls.Add(enabledCheckBox);
            // laid out before the panel's own controls, above them
            Load += (s, e) => enabledCheckBox.SendToBack();
        }

        /// <summary>Whether the blacklist is in use, as the operator ticks it; the form writes the settings only when it is.</summary>
        public virtual bool BlacklistEnabled
        {
            get { return enabledCheckBox.Checked; }
            set { enabledCheckBox.Checked = value; }
        }

        /// <summary>Shows the plug-in's stored settings.</summary>
        public abstract void ReadBlacklistConfig(IConfigurationSerializer configurationSerializer);

        /// <summary>Stores the settings as edited in the control.</summary>
        public abstract void WriteBlacklistConfig(IConfigurationSerializer configurationSerializer);

        protected virtual void OnDownloadStarted(EventArgs e)
        {
            if (DownloadStarted != null) DownloadStarted(this, e);
        }

        protected virtual void OnDownloadCompleted(EventArgs e)
        {
            if (DownloadCompleted != null) DownloadCompleted(this, e);
        }
    }
}
