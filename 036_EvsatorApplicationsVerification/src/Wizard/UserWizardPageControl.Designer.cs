namespace Evsator.Applications.Verification.Wizard
{
    partial class UserWizardPageControl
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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UserWizardPageControl));
            this.userTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.verifyNewPasswordPictureBox = new System.Windows.Forms.PictureBox();
            this.createSsoUserBlurbLabel = new System.Windows.Forms.Label();
            this.verifyNewPasswordTextBox = new System.Windows.Forms.TextBox();
            this.newPasswordLabel = new System.Windows.Forms.Label();
            this.newPasswordTextBox = new System.Windows.Forms.TextBox();
            this.verifyNewPasswordLabel = new System.Windows.Forms.Label();
            this.newPasswordBlurbLabel = new System.Windows.Forms.Label();
            this.createSsoUserCheckBox = new System.Windows.Forms.CheckBox();
            this.newPasswordPictureBox = new System.Windows.Forms.PictureBox();
            this.userTableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.verifyNewPasswordPictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.newPasswordPictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // userTableLayoutPanel
            // 
            this.userTableLayoutPanel.ColumnCount = 3;
            this.userTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140F));
            this.userTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.userTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.userTableLayoutPanel.Controls.Add(this.verifyNewPasswordPictureBox, 2, 2);
            this.userTableLayoutPanel.Controls.Add(this.createSsoUserBlurbLabel, 0, 3);
            this.userTableLayoutPanel.Controls.Add(this.verifyNewPasswordTextBox, 1, 2);
            this.userTableLayoutPanel.Controls.Add(this.newPasswordLabel, 0, 1);
            this.userTableLayoutPanel.Controls.Add(this.newPasswordTextBox, 1, 1);
            this.userTableLayoutPanel.Controls.Add(this.verifyNewPasswordLabel, 0, 2);
            this.userTableLayoutPanel.Controls.Add(this.newPasswordBlurbLabel, 0, 0);
            this.userTableLayoutPanel.Controls.Add(this.createSsoUserCheckBox, 0, 4);
            this.userTableLayoutPanel.Controls.Add(this.newPasswordPictureBox, 2, 1);
            this.userTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.userTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.userTableLayoutPanel.Name = "userTableLayoutPanel";
            this.userTableLayoutPanel.RowCount = 6;
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.userTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.userTableLayoutPanel.Size = new System.Drawing.Size(400, 320);
            this.userTableLayoutPanel.TabIndex = 0;
            // 
            // verifyNewPasswordPictureBox
            // 
            this.verifyNewPasswordPictureBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.verifyNewPasswordPictureBox.Image = global::Evsator.Applications.Verification.Properties.Resources.Key_Error_16x16;
            this.verifyNewPasswordPictureBox.Location = new System.Drawing.Point(377, 80);
            this.verifyNewPasswordPictureBox.Name = "verifyNewPasswordPictureBox";
            this.verifyNewPasswordPictureBox.Size = new System.Drawing.Size(20, 20);
            this.verifyNewPasswordPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.verifyNewPasswordPictureBox.TabIndex = 8;
            this.verifyNewPasswordPictureBox.TabStop = false;
            // 
            // createSsoUserBlurbLabel
            // 
            this.createSsoUserBlurbLabel.AutoSize = true;
            this.userTableLayoutPanel.SetColumnSpan(this.createSsoUserBlurbLabel, 3);
            this.createSsoUserBlurbLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.createSsoUserBlurbLabel.Location = new System.Drawing.Point(3, 103);
            this.createSsoUserBlurbLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.createSsoUserBlurbLabel.Name = "createSsoUserBlurbLabel";
            this.createSsoUserBlurbLabel.Padding = new System.Windows.Forms.Padding(0, 6, 0, 6);
            this.createSsoUserBlurbLabel.Size = new System.Drawing.Size(394, 51);
            this.createSsoUserBlurbLabel.TabIndex = 5;
            this.createSsoUserBlurbLabel.Text = resources.GetString("createSsoUserBlurbLabel.Text");
            // 
            // verifyNewPasswordTextBox
            // 
            this.verifyNewPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.verifyNewPasswordTextBox.Location = new System.Drawing.Point(143, 80);
            this.verifyNewPasswordTextBox.Name = "verifyNewPasswordTextBox";
            this.verifyNewPasswordTextBox.Size = new System.Drawing.Size(228, 20);
            this.verifyNewPasswordTextBox.TabIndex = 3;
            this.verifyNewPasswordTextBox.UseSystemPasswordChar = true;
            this.verifyNewPasswordTextBox.TextChanged += new System.EventHandler(this.verifyNewPasswordTextBox_TextChanged);
            // 
            // newPasswordLabel
            // 
            this.newPasswordLabel.AutoSize = true;
            this.newPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.newPasswordLabel.Location = new System.Drawing.Point(3, 51);
            this.newPasswordLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.newPasswordLabel.Name = "newPasswordLabel";
            this.newPasswordLabel.Size = new System.Drawing.Size(134, 26);
            this.newPasswordLabel.TabIndex = 0;
            this.newPasswordLabel.Text = "Enter new password";
            this.newPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // newPasswordTextBox
            // 
            this.newPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.newPasswordTextBox.Location = new System.Drawing.Point(143, 54);
            this.newPasswordTextBox.Name = "newPasswordTextBox";
            this.newPasswordTextBox.Size = new System.Drawing.Size(228, 20);
            this.newPasswordTextBox.TabIndex = 1;
            this.newPasswordTextBox.UseSystemPasswordChar = true;
            this.newPasswordTextBox.TextChanged += new System.EventHandler(this.newPasswordTextBox_TextChanged);
            // 
            // verifyNewPasswordLabel
            // 
            this.verifyNewPasswordLabel.AutoSize = true;
            this.verifyNewPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.verifyNewPasswordLabel.Location = new System.Drawing.Point(3, 77);
            this.verifyNewPasswordLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.verifyNewPasswordLabel.Name = "verifyNewPasswordLabel";
            this.verifyNewPasswordLabel.Size = new System.Drawing.Size(134, 26);
            this.verifyNewPasswordLabel.TabIndex = 2;
            this.verifyNewPasswordLabel.Text = "Enter new password again";
            this.verifyNewPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // newPasswordBlurbLabel
            // 
            this.newPasswordBlurbLabel.AutoSize = true;
            this.userTableLayoutPanel.SetColumnSpan(this.newPasswordBlurbLabel, 3);
            this.newPasswordBlurbLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.newPasswordBlurbLabel.Location = new System.Drawing.Point(3, 0);
            this.newPasswordBlurbLabel.MinimumSize = new System.Drawing.Size(0, 26);
            this.newPasswordBlurbLabel.Name = "newPasswordBlurbLabel";
            this.newPasswordBlurbLabel.Padding = new System.Windows.Forms.Padding(0, 6, 0, 6);
            this.newPasswordBlurbLabel.Size = new System.Drawing.Size(394, 51);
            this.newPasswordBlurbLabel.TabIndex = 4;
            this.newPasswordBlurbLabel.Text = resources.GetString("newPasswordBlurbLabel.Text");
            // 
            // createSsoUserCheckBox
            // 
            this.createSsoUserCheckBox.AutoSize = true;
            this.userTableLayoutPanel.SetColumnSpan(this.createSsoUserCheckBox, 3);
            this.createSsoUserCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.createSsoUserCheckBox.Location = new System.Drawing.Point(3, 157);
            this.createSsoUserCheckBox.Name = "createSsoUserCheckBox";
            this.createSsoUserCheckBox.Size = new System.Drawing.Size(394, 17);
            this.createSsoUserCheckBox.TabIndex = 6;
            this.createSsoUserCheckBox.Text = "Create an pivCLASS SSO user for your Windows account";
            this.createSsoUserCheckBox.UseVisualStyleBackColor = true;
            // 
            // newPasswordPictureBox
            // 
            this.newPasswordPictureBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.newPasswordPictureBox.Image = global::Evsator.Applications.Verification.Properties.Resources.Key_Error_16x16;
            this.newPasswordPictureBox.Location = new System.Drawing.Point(377, 54);
            this.newPasswordPictureBox.Name = "newPasswordPictureBox";
            this.newPasswordPictureBox.Size = new System.Drawing.Size(20, 20);
            this.newPasswordPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.newPasswordPictureBox.TabIndex = 7;
            this.newPasswordPictureBox.TabStop = false;
            // 
            // UserWizardPageControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.userTableLayoutPanel);
            this.Name = "UserWizardPageControl";
            this.Size = new System.Drawing.Size(400, 320);
            this.userTableLayoutPanel.ResumeLayout(false);
            this.userTableLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.verifyNewPasswordPictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.newPasswordPictureBox)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel userTableLayoutPanel;
        private System.Windows.Forms.TextBox verifyNewPasswordTextBox;
        private System.Windows.Forms.Label newPasswordLabel;
        private System.Windows.Forms.TextBox newPasswordTextBox;
        private System.Windows.Forms.Label verifyNewPasswordLabel;
        private System.Windows.Forms.Label newPasswordBlurbLabel;
        private System.Windows.Forms.Label createSsoUserBlurbLabel;
        private System.Windows.Forms.CheckBox createSsoUserCheckBox;
        private System.Windows.Forms.PictureBox verifyNewPasswordPictureBox;
        private System.Windows.Forms.PictureBox newPasswordPictureBox;
    }
}
