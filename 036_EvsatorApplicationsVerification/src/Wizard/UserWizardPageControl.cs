/*
 * Wizard page that collects a new password twice, plus a choice about creating an SSO user. The
 * password is accepted only when it has at least eight characters and both boxes match. The icons
 * beside the boxes switch between error and okay images as text is typed.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Wizard
{
    public partial class UserWizardPageControl : UserControl
    {
        public UserWizardPageControl()
        {
            InitializeComponent();
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean CreateSsoUserFlag
        {
            get { return createSsoUserCheckBox.Checked; }
            set { createSsoUserCheckBox.Checked = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean IsPasswordValid
        {
            // Only the second box's length is tested, but the equality check makes it hold for
            // both boxes. For example, "abc12345" twice is valid, while "abc1234" twice is not.
            get { return verifyNewPasswordTextBox.Text.Length >= 8 && newPasswordTextBox.Text == verifyNewPasswordTextBox.Text; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public String Password
        {
            get
            {
                if (!IsPasswordValid)
                {
                    // Callers get an empty string rather than a short or mismatched password.
                    return String.Empty;
                }

                return newPasswordTextBox.Text;
            }
            // The same value is written to both boxes, so any value of eight or more characters
            // makes IsPasswordValid true. The TextChanged handlers then refresh both icons.
            set { newPasswordTextBox.Text = verifyNewPasswordTextBox.Text = value; }
        }

        // class methods

        private void newPasswordTextBox_TextChanged(object sender, EventArgs e)
        {
            // This icon reflects length only, and the second icon shows whether the two boxes
            // match.
            newPasswordPictureBox.Image = 
                newPasswordTextBox.Text.Length >= 8
                    ? Properties.Resources.Key_Okay_16x16
                    : Properties.Resources.Key_Error_16x16;
        }

        private void verifyNewPasswordTextBox_TextChanged(object sender, EventArgs e)
        {
            verifyNewPasswordPictureBox.Image = 
                verifyNewPasswordTextBox.Text.Length >= 8 && verifyNewPasswordTextBox.Text == newPasswordTextBox.Text
                    ? Properties.Resources.Key_Okay_16x16
                    : Properties.Resources.Key_Error_16x16;
        }
    }
}
