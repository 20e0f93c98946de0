/*
 * Change-password dialog with three masked boxes. Each edit in any box reruns OnChange, which
 * marks each failing box with an error and enables OK only when all checks pass. Load runs the
 * same check once, so OK starts disabled while the fields are empty. Callers read trimmed values
 * through Password and NewPassword.
 */
using System;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    public partial class ChangePassword : Form
    {
        public ChangePassword()
        {
            InitializeComponent();
            // Points F1 help at the application's online help; this form's topic keyword is set in
            // InitializeComponent.
            helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
        }

        public string NewPassword
        {
            get { return textBoxNewPassword.Text.Trim(); }
        }

        public string Password
        {
            get { return textBoxCurrentPassword.Text.Trim(); }
        }

        // validates the entered passwords and enables OK only when all checks pass
        private void OnChange(object sender, EventArgs e)
        {
            // True when the trimmed current password has at least 8 characters, so "  abcdefg  "
            // trims to 7 and fails.
            var disableOk = textBoxCurrentPassword.Text.Trim().Length >= 8;
            var newPassword = textBoxNewPassword.Text.Trim().Length >= 8 && textBoxCurrentPassword.Text.Trim() != textBoxNewPassword.Text.Trim();
            // Compares raw, untrimmed text, so a trailing space typed in only one box counts as a
            // mismatch.
            var retypedNew = textBoxNewPassword.Text == textBoxNewPassword2.Text;

            errorProviderPassword.SetError(textBoxCurrentPassword, disableOk ? "" : "The Password field must be at least " + 8 + " characters long");
            errorProviderNewPassword.SetError(textBoxNewPassword, newPassword ? "" : "The new password field must be at least " + 8 + " characters long and different from your current password.");
            errorProviderNewPassword.SetError(textBoxNewPassword2, retypedNew ? "" : "The retyped password does not match the new password field");

            btnOk.Enabled = disableOk && newPassword && retypedNew;
        }

        private void ChangePassword_Load(object sender, EventArgs e)
        {
            OnChange(null, EventArgs.Empty);
        }
    }
}
