/*
 * A modal dialog that shows a read-only computer ID and collects a customer ID and license string.
 * Callers read and write all three values through properties that pass straight through to the
 * text boxes. The OK and Cancel buttons carry DialogResult values, so when the form is shown with
 * ShowDialog either button closes it and returns its result. The control box is hidden, so those
 * buttons are the only on-form way out.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
    public class IdentixLicenseForm : Form
    {
        private System.ComponentModel.IContainer components = null;
        private Label _ComputerIDLabel;
        private TextBox _ComputerIDTextBox;
        private Label _CustomerIDLabel;
        private TextBox _CustomerIDTextBox;
        private Label _LicenseStringLabel;
        private TextBox _LicenseStringTextBox;
        private Button _OKButton;
        private Button _CancelButton;

        public IdentixLicenseForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Settable only from code: the text box behind it is ReadOnly, so the user can see and
        /// copy the value but not change it.
        /// </summary>
        public string ComputerID
        {
            set
            {
                _ComputerIDTextBox.Text = value;
            }
            get
            {
                return _ComputerIDTextBox.Text;
            }
        }

        public string CustomerID
        {
            set
            {
                _CustomerIDTextBox.Text = value;
            }
            get
            {
                return _CustomerIDTextBox.Text;
            }
        }

        public string LicenseString
        {
            set
            {
                _LicenseStringTextBox.Text = value;
            }
            get
            {
                return _LicenseStringTextBox.Text;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this._ComputerIDLabel = new Label();
            this._ComputerIDTextBox = new TextBox();
            this._CustomerIDLabel = new Label();
            this._CustomerIDTextBox = new TextBox();
            this._LicenseStringLabel = new Label();
            this._LicenseStringTextBox = new TextBox();
            this._OKButton = new Button();
            this._CancelButton = new Button();
            this.SuspendLayout();
            // 
            // _ComputerIDLabel
            // 
            this._ComputerIDLabel.AutoSize = true;
            this._ComputerIDLabel.Location = new Point(12, 15);
            this._ComputerIDLabel.Name = "_ComputerIDLabel";
            this._ComputerIDLabel.Size = new Size(66, 13);
            this._ComputerIDLabel.TabIndex = 0;
            this._ComputerIDLabel.Text = "Computer ID";
            // 
            // _ComputerIDTextBox
            // 
            this._ComputerIDTextBox.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) | AnchorStyles.Right)));
            this._ComputerIDTextBox.Location = new Point(92, 12);
            this._ComputerIDTextBox.Name = "_ComputerIDTextBox";
            this._ComputerIDTextBox.ReadOnly = true;
            this._ComputerIDTextBox.Size = new Size(208, 20);
            this._ComputerIDTextBox.TabIndex = 1;
            // 
            // _CustomerIDLabel
            // 
            this._CustomerIDLabel.AutoSize = true;
            this._CustomerIDLabel.Location = new Point(12, 41);
            this._CustomerIDLabel.Name = "_CustomerIDLabel";
            this._CustomerIDLabel.Size = new Size(65, 13);
            this._CustomerIDLabel.TabIndex = 2;
            this._CustomerIDLabel.Text = "Customer ID";
            // 
            // _CustomerIDTextBox
            // 
            this._CustomerIDTextBox.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) | AnchorStyles.Right)));
            this._CustomerIDTextBox.Location = new Point(92, 38);
            this._CustomerIDTextBox.Name = "_CustomerIDTextBox";
            this._CustomerIDTextBox.Size = new Size(208, 20);
            this._CustomerIDTextBox.TabIndex = 3;
            // 
            // _LicenseStringLabel
            // 
            this._LicenseStringLabel.AutoSize = true;
            this._LicenseStringLabel.Location = new Point(12, 67);
            this._LicenseStringLabel.Name = "_LicenseStringLabel";
            this._LicenseStringLabel.Size = new Size(72, 13);
            this._LicenseStringLabel.TabIndex = 4;
            this._LicenseStringLabel.Text = "License string";
            // 
            // _LicenseStringTextBox
            // 
            this._LicenseStringTextBox.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) | AnchorStyles.Right)));
            this._LicenseStringTextBox.Location = new Point(92, 64);
            this._LicenseStringTextBox.Name = "_LicenseStringTextBox";
            this._LicenseStringTextBox.Size = new Size(208, 20);
            this._LicenseStringTextBox.TabIndex = 5;
            // 
            // _OKButton
            // 
            this._OKButton.Anchor = AnchorStyles.Bottom;
            this._OKButton.DialogResult = DialogResult.OK;
            this._OKButton.Location = new Point(73, 100);
            this._OKButton.Name = "_OKButton";
            this._OKButton.Size = new Size(80, 23);
            this._OKButton.TabIndex = 6;
            this._OKButton.Text = "OK";
            this._OKButton.UseVisualStyleBackColor = true;
            // 
            // _CancelButton
            // 
            this._CancelButton.Anchor = AnchorStyles.Bottom;
            this._CancelButton.DialogResult = DialogResult.Cancel;
            this._CancelButton.Location = new Point(159, 100);
            this._CancelButton.Name = "_CancelButton";
            this._CancelButton.Size = new Size(80, 23);
            this._CancelButton.TabIndex = 7;
            this._CancelButton.Text = "Cancel";
            this._CancelButton.UseVisualStyleBackColor = true;
            // 
            // IdentixLicenseForm
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(312, 135);
            this.ControlBox = false;
            this.Controls.Add(this._CancelButton);
            this.Controls.Add(this._OKButton);
            this.Controls.Add(this._LicenseStringTextBox);
            this.Controls.Add(this._LicenseStringLabel);
            this.Controls.Add(this._CustomerIDTextBox);
            this.Controls.Add(this._CustomerIDLabel);
            this.Controls.Add(this._ComputerIDTextBox);
            this.Controls.Add(this._ComputerIDLabel);
            this.Name = "IdentixLicenseForm";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = SizeGripStyle.Hide;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Identix Matcher License";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
