using System;
using System.Drawing;
using System.Windows.Forms;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// PIN entry dialog: digits from the keyboard or the on-screen keypad; OK is enabled once the
    /// PIN has the minimum length, and no more than the maximum is taken.
    /// </summary>
    public class KeyPadForm : Form
    {
        private readonly int _minimumLength;
        private readonly TextBox _pinBox = new TextBox { PasswordChar = '*', Font = new Font(FontFamily.GenericSansSerif, 16), Width = 180, Left = 10, Top = 10 };
        private readonly Button _okButton = new Button { Text = "OK", DialogResult = DialogResult.OK, Enabled = false };

        public KeyPadForm(int minimumLength, int maximumLength)
        {
            _minimumLength = minimumLength;
            Text = "Enter PIN";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MaximizeBox = MinimizeBox = false;
            ClientSize = new Size(200, 260);
            _pinBox.MaxLength = maximumLength;
            _pinBox.KeyPress += (s, e) => e.Handled = !char.IsDigit(e.KeyChar) && !char.IsControl(e.KeyChar);
            _pinBox.TextChanged += (s, e) => _okButton.Enabled = _pinBox.Text.Length >= _minimumLength;
            Controls.Add(_pinBox);

            string[] keys = { "1", "2", "3", "4", "5", "6", "7", "8", "9", "Clear", "0", "<" };
            for (int i = 0; i < keys.Length; i++)
            {
                var key = new Button { Text = keys[i], Width = 56, Height = 36, Left = 10 + (i % 3) * 62, Top = 50 + (i / 3) * 42 };
                string k = keys[i];
                key.Click += (s, e) => Press(k);
                Controls.Add(key);
            }
            var cancelButton = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Left = 105, Top = 225 };
            _okButton.Left = 10;
            _okButton.Top = 225;
            Controls.Add(_okButton);
            Controls.Add(cancelButton);
            AcceptButton = _okButton;
            CancelButton = cancelButton;
        }

        private void Press(string key)
        {
            if (key == "Clear")
                _pinBox.Text = "";
            else if (key == "<")
                _pinBox.Text = _pinBox.Text.Length > 0 ? _pinBox.Text.Substring(0, _pinBox.Text.Length - 1) : "";
            else if (_pinBox.Text.Length < _pinBox.MaxLength)
                _pinBox.Text += key;
        }

        public string PIN
        {
            get { return _pinBox.Text; }
        }
    }
}
