using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Config_controls
{
    /// <summary>
    /// Server blacklist configuration ui control.
    /// </summary>
    public partial class ServerBlacklistConfig : UserControl
    {
        /// <summary>
        /// The spinner keeps its default enabled state until a CheckedChanged or ValueChanged event
        /// runs DoControlSensitivity, so it can be editable while update checks are off.
        /// </summary>
        public ServerBlacklistConfig()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Flag indicating if blacklist registration validation is enabled.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean BlacklistRegistrationEnabled
        {
            get { return blacklistsRegistrationCheckBox.Checked; }
            // Assigning a different value raises CheckedChanged, which reapplies control
            // sensitivity.
            set { blacklistsRegistrationCheckBox.Checked = value; }
        }

        /// <summary>
        /// Flag indicating the blacklist updater is enabled.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean BlacklistUpdaterEnabled
        {
            get { return blacklistUpdaterCheckBox.Checked; }
            set { blacklistUpdaterCheckBox.Checked = value; }
        }

        /// <summary>
        /// Blacklist updater interval in hours.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Int32 BlacklistUpdaterInterval
        {
            // NumericUpDown holds a decimal; the cast truncates any fraction, and the 9999 maximum
            // keeps the result well inside Int32.
            get { return ((Int32)blacklistUpdaterNumericUpDown.Value); }
            // Setting Value outside the spinner's range throws ArgumentOutOfRangeException; the
            // Designer sets Maximum to 9999 and leaves Minimum at its default, so callers must
            // clamp stored intervals first.
            set { blacklistUpdaterNumericUpDown.Value = value; }
        }

        /// <summary>
        /// Flag indicating whether or not to use FASC-N for PIV-I FIPS 201-2 Federal Agencies card identifier.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean UseFascNAsFederalPivICardID
        {
            get { return useFascNAsFederalPivICardIdCheckBox.Checked; }
            set { useFascNAsFederalPivICardIdCheckBox.Checked = value; }
        }

        /// <summary>
        /// Greys out the hour spinner whenever periodic update checks are off, so the interval can
        /// only be edited while it takes effect.
        /// </summary>
        private void DoControlSensitivity()
        {
            blacklistUpdaterNumericUpDown.Enabled = blacklistUpdaterCheckBox.Checked;
        }

        private void blacklistsRegistrationCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }

        private void blacklistUpdaterCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }

        private void blacklistUpdaterNumericUpDown_ValueChanged(object sender, EventArgs e)
        {
            DoControlSensitivity();
        }
    }
}
