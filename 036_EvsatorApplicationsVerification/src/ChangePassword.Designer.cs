using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
    partial class ChangePassword
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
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
            components = new System.ComponentModel.Container();
            currentPasswordLabel = new System.Windows.Forms.Label();
            newPasswordLabel = new System.Windows.Forms.Label();
            retypeNewPasswordLabel = new System.Windows.Forms.Label();
            textBoxCurrentPassword = new System.Windows.Forms.TextBox();
            textBoxNewPassword = new System.Windows.Forms.TextBox();
            textBoxNewPassword2 = new System.Windows.Forms.TextBox();
            btnCancel = new System.Windows.Forms.Button();
            btnOk = new System.Windows.Forms.Button();
            errorProviderPassword = new System.Windows.Forms.ErrorProvider(components);
            errorProviderNewPassword = new System.Windows.Forms.ErrorProvider(components);
            errorProviderRetyped = new System.Windows.Forms.ErrorProvider(components);
            tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            helpProvider = new System.Windows.Forms.HelpProvider();
            ((System.ComponentModel.ISupportInitialize)(errorProviderPassword)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(errorProviderNewPassword)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(errorProviderRetyped)).BeginInit();
            tableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // currentPasswordLabel
            // 
            currentPasswordLabel.AutoSize = true;
            currentPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            currentPasswordLabel.Location = new System.Drawing.Point(37, 15);
            currentPasswordLabel.Margin = new System.Windows.Forms.Padding(3);
            currentPasswordLabel.Name = "currentPasswordLabel";
            currentPasswordLabel.Padding = new System.Windows.Forms.Padding(3);
            currentPasswordLabel.Size = new System.Drawing.Size(161, 20);
            currentPasswordLabel.TabIndex = 0;
            currentPasswordLabel.Text = "Current password";
            // 
            // newPasswordLabel
            // 
            newPasswordLabel.AutoSize = true;
            newPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            newPasswordLabel.Location = new System.Drawing.Point(37, 41);
            newPasswordLabel.Margin = new System.Windows.Forms.Padding(3);
            newPasswordLabel.Name = "newPasswordLabel";
            newPasswordLabel.Padding = new System.Windows.Forms.Padding(3);
            newPasswordLabel.Size = new System.Drawing.Size(161, 20);
            newPasswordLabel.TabIndex = 2;
            newPasswordLabel.Text = "New password";
            // 
            // retypeNewPasswordLabel
            // 
            retypeNewPasswordLabel.AutoSize = true;
            retypeNewPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            retypeNewPasswordLabel.Location = new System.Drawing.Point(37, 67);
            retypeNewPasswordLabel.Margin = new System.Windows.Forms.Padding(3);
            retypeNewPasswordLabel.Name = "retypeNewPasswordLabel";
            retypeNewPasswordLabel.Padding = new System.Windows.Forms.Padding(3);
            retypeNewPasswordLabel.Size = new System.Drawing.Size(161, 20);
            retypeNewPasswordLabel.TabIndex = 4;
            retypeNewPasswordLabel.Text = "Retype new password";
            // 
            // textBoxCurrentPassword
            // 
            textBoxCurrentPassword.Dock = System.Windows.Forms.DockStyle.Fill;
            textBoxCurrentPassword.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular,
                                                                  System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textBoxCurrentPassword.Location = new System.Drawing.Point(204, 15);
            textBoxCurrentPassword.MaxLength = 32;
            textBoxCurrentPassword.Name = "textBoxCurrentPassword";
            textBoxCurrentPassword.Size = new System.Drawing.Size(161, 20);
            textBoxCurrentPassword.TabIndex = 1;
            textBoxCurrentPassword.UseSystemPasswordChar = true;
            textBoxCurrentPassword.TextChanged += OnChange;
            // 
            // textBoxNewPassword
            // 
            textBoxNewPassword.Dock = System.Windows.Forms.DockStyle.Fill;
            textBoxNewPassword.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular,
                                                              System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textBoxNewPassword.Location = new System.Drawing.Point(204, 41);
            textBoxNewPassword.MaxLength = 32;
            textBoxNewPassword.Name = "textBoxNewPassword";
            textBoxNewPassword.Size = new System.Drawing.Size(161, 20);
            textBoxNewPassword.TabIndex = 3;
            textBoxNewPassword.UseSystemPasswordChar = true;
            textBoxNewPassword.TextChanged += OnChange;
            // 
            // textBoxNewPassword2
            // 
            textBoxNewPassword2.Dock = System.Windows.Forms.DockStyle.Fill;
            textBoxNewPassword2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular,
                                                               System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textBoxNewPassword2.Location = new System.Drawing.Point(204, 67);
            textBoxNewPassword2.MaxLength = 32;
            textBoxNewPassword2.Name = "textBoxNewPassword2";
            textBoxNewPassword2.Size = new System.Drawing.Size(161, 20);
            textBoxNewPassword2.TabIndex = 5;
            textBoxNewPassword2.UseSystemPasswordChar = true;
            textBoxNewPassword2.TextChanged += OnChange;
            // 
            // btnCancel
            // 
            btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            btnCancel.Dock = System.Windows.Forms.DockStyle.Left;
            btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            btnCancel.Location = new System.Drawing.Point(204, 115);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 23);
            btnCancel.TabIndex = 7;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // 
            // btnOk
            // 
            btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            btnOk.Dock = System.Windows.Forms.DockStyle.Right;
            btnOk.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            btnOk.Location = new System.Drawing.Point(123, 115);
            btnOk.Name = "btnOk";
            btnOk.Size = new System.Drawing.Size(75, 23);
            btnOk.TabIndex = 6;
            btnOk.Text = "OK";
            btnOk.UseVisualStyleBackColor = true;
            // 
            // errorProviderPassword
            // 
            errorProviderPassword.ContainerControl = this;
            // 
            // errorProviderNewPassword
            // 
            errorProviderNewPassword.ContainerControl = this;
            // 
            // errorProviderRetyped
            // 
            errorProviderRetyped.ContainerControl = this;
            // 
            // tableLayoutPanel
            // 
            tableLayoutPanel.ColumnCount = 2;
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            tableLayoutPanel.Controls.Add(currentPasswordLabel, 0, 0);
            tableLayoutPanel.Controls.Add(textBoxNewPassword2, 1, 2);
            tableLayoutPanel.Controls.Add(newPasswordLabel, 0, 1);
            tableLayoutPanel.Controls.Add(textBoxNewPassword, 1, 1);
            tableLayoutPanel.Controls.Add(textBoxCurrentPassword, 1, 0);
            tableLayoutPanel.Controls.Add(btnOk, 0, 4);
            tableLayoutPanel.Controls.Add(btnCancel, 1, 4);
            tableLayoutPanel.Controls.Add(retypeNewPasswordLabel, 0, 2);
            tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            tableLayoutPanel.Name = "tableLayoutPanel";
            tableLayoutPanel.Padding = new System.Windows.Forms.Padding(34, 12, 34, 12);
            tableLayoutPanel.RowCount = 5;
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            tableLayoutPanel.Size = new System.Drawing.Size(402, 153);
            tableLayoutPanel.TabIndex = 8;
            // 
            // ChangePassword
            // 
            AcceptButton = btnOk;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            BackColor = System.Drawing.SystemColors.Control;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(402, 153);
            ControlBox = false;
            Controls.Add(tableLayoutPanel);
            Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F);
            ForeColor = System.Drawing.SystemColors.ControlText;
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            helpProvider.SetHelpKeyword(this, "Change-Password-Form.html");
            helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(330, 155);
            Name = "ChangePassword";
            helpProvider.SetShowHelp(this, true);
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "Change Password";
            Load += ChangePassword_Load;
            ((System.ComponentModel.ISupportInitialize)(errorProviderPassword)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(errorProviderNewPassword)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(errorProviderRetyped)).EndInit();
            tableLayoutPanel.ResumeLayout(false);
            tableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private Label currentPasswordLabel;
        private Label newPasswordLabel;
        private Label retypeNewPasswordLabel;
        private TextBox textBoxCurrentPassword;
        private TextBox textBoxNewPassword;
        private TextBox textBoxNewPassword2;
        private Button btnCancel;
        private Button btnOk;
        private ErrorProvider errorProviderPassword;
        private ErrorProvider errorProviderNewPassword;
        private ErrorProvider errorProviderRetyped;
        private TableLayoutPanel tableLayoutPanel;
        private HelpProvider helpProvider;
    }
}
