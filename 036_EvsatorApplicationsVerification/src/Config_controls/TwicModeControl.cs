/*
 * Exposes TWIC verification settings as properties that read and write the designer-built combo
 * box and check boxes directly, and enables the require-data box only while lookup is checked.
 */
using System;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Config_controls
{
    public partial class TwicModeControl : UserControl
    {
        public TwicModeControl()
        {
            InitializeComponent();
        }

        [System.ComponentModel.Browsable(false)]
        public int TwicMode
        {
            // The mode number is one-based: "Mode 1" gives 1, "Registration" gives 6, and no
            // selection (index -1) gives 0.
            get { return comboBoxTwicMode.SelectedIndex + 1; }
            // Setting 0 clears the selection; values below 0 or above 6 make the combo box throw.
            set { comboBoxTwicMode.SelectedIndex = value - 1; }
        }

        [System.ComponentModel.Browsable(false)]
        public bool LookupTwicPersonData
        {
            get { return checkBoxLookupPersonData.Checked; }
            set { checkBoxLookupPersonData.Checked = value; }
        }

        [System.ComponentModel.Browsable(false)]
        public bool RequirePersonData
        {
            get { return checkBoxRequirePersonData.Checked; }
            set { checkBoxRequirePersonData.Checked = value; }
        }

        public bool ReadPivCert
        {
            get { return checkBoxReadPivCert.Checked; }
            set { checkBoxReadPivCert.Checked = value; }
        }

        private void checkBoxLookupPersonData_CheckedChanged(object sender, EventArgs e)
        {
            // Disabling leaves the require box's Checked value unchanged.
            checkBoxRequirePersonData.Enabled = checkBoxLookupPersonData.Checked;
        }
    }
}
