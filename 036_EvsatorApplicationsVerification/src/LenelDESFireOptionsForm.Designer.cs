namespace Evsator.Applications.Verification
{
	partial class LenelDESFireOptionsForm
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">
		/// true for managed objects to be disposed; otherwise, false.
		/// </param>
		protected override void Dispose(bool disposing)
		{
			if ( disposing && components != null )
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
			this.okButton = new System.Windows.Forms.Button();
			this.cancelButton = new System.Windows.Forms.Button();
			this.textBoxKey1 = new System.Windows.Forms.TextBox();
			this.labelKey1 = new System.Windows.Forms.Label();
			this.pictureBoxKey1 = new System.Windows.Forms.PictureBox();
			this.pictureBoxVerifyKey1 = new System.Windows.Forms.PictureBox();
			this.labelVerifyKey1 = new System.Windows.Forms.Label();
			this.textBoxVerifyKey1 = new System.Windows.Forms.TextBox();
			this.pictureBoxVerifyKey2 = new System.Windows.Forms.PictureBox();
			this.labelVerifyKey2 = new System.Windows.Forms.Label();
			this.textBoxVerifyKey2 = new System.Windows.Forms.TextBox();
			this.pictureBoxKey2 = new System.Windows.Forms.PictureBox();
			this.labelKey2 = new System.Windows.Forms.Label();
			this.textBoxKey2 = new System.Windows.Forms.TextBox();
			this.pictureBoxVerifyKey3 = new System.Windows.Forms.PictureBox();
			this.labelVerifyKey3 = new System.Windows.Forms.Label();
			this.textBoxVerifyKey3 = new System.Windows.Forms.TextBox();
			this.pictureBoxKey3 = new System.Windows.Forms.PictureBox();
			this.labelKey3 = new System.Windows.Forms.Label();
			this.textBoxKey3 = new System.Windows.Forms.TextBox();
			this.helpProvider = new System.Windows.Forms.HelpProvider();
			this.tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.ckcmGroupBox = new System.Windows.Forms.GroupBox();
			this.ckcmTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey2)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey2)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey3)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey3)).BeginInit();
			this.tableLayoutPanel.SuspendLayout();
			this.ckcmGroupBox.SuspendLayout();
			this.ckcmTableLayoutPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// okButton
			// 
			this.okButton.Dock = System.Windows.Forms.DockStyle.Right;
			this.okButton.Location = new System.Drawing.Point(49, 225);
			this.okButton.Name = "okButton";
			this.okButton.Size = new System.Drawing.Size(100, 23);
			this.okButton.TabIndex = 13;
			this.okButton.Text = "OK";
			this.okButton.UseVisualStyleBackColor = true;
			this.okButton.Click += new System.EventHandler(this.buttonOkay_Click);
			// 
			// cancelButton
			// 
			this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.cancelButton.Location = new System.Drawing.Point(155, 225);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new System.Drawing.Size(100, 23);
			this.cancelButton.TabIndex = 14;
			this.cancelButton.Text = "Cancel";
			this.cancelButton.UseVisualStyleBackColor = true;
			// 
			// textBoxKey1
			// 
			this.textBoxKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxKey1.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxKey1.Location = new System.Drawing.Point(123, 3);
			this.textBoxKey1.MaxLength = 16;
			this.textBoxKey1.Name = "textBoxKey1";
			this.textBoxKey1.PasswordChar = '*';
			this.textBoxKey1.Size = new System.Drawing.Size(80, 26);
			this.textBoxKey1.TabIndex = 2;
			this.textBoxKey1.Text = "0000000000000000";
			this.textBoxKey1.TextChanged += new System.EventHandler(this.textBoxKeyI_TextChanged);
			// 
			// labelKey1
			// 
			this.labelKey1.AutoSize = true;
			this.labelKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelKey1.Location = new System.Drawing.Point(3, 0);
			this.labelKey1.Name = "labelKey1";
			this.labelKey1.Size = new System.Drawing.Size(114, 31);
			this.labelKey1.TabIndex = 1;
			this.labelKey1.Text = "Key #1";
			this.labelKey1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// pictureBoxKey1
			// 
			this.pictureBoxKey1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxKey1.Location = new System.Drawing.Point(209, 3);
			this.pictureBoxKey1.Name = "pictureBoxKey1";
			this.pictureBoxKey1.Size = new System.Drawing.Size(26, 25);
			this.pictureBoxKey1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxKey1.TabIndex = 6;
			this.pictureBoxKey1.TabStop = false;
			// 
			// pictureBoxVerifyKey1
			// 
			this.pictureBoxVerifyKey1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxVerifyKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxVerifyKey1.Location = new System.Drawing.Point(209, 34);
			this.pictureBoxVerifyKey1.Name = "pictureBoxVerifyKey1";
			this.pictureBoxVerifyKey1.Size = new System.Drawing.Size(26, 25);
			this.pictureBoxVerifyKey1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxVerifyKey1.TabIndex = 9;
			this.pictureBoxVerifyKey1.TabStop = false;
			// 
			// labelVerifyKey1
			// 
			this.labelVerifyKey1.AutoSize = true;
			this.labelVerifyKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelVerifyKey1.Location = new System.Drawing.Point(3, 31);
			this.labelVerifyKey1.Name = "labelVerifyKey1";
			this.labelVerifyKey1.Size = new System.Drawing.Size(114, 31);
			this.labelVerifyKey1.TabIndex = 3;
			this.labelVerifyKey1.Text = "Verify key #1";
			this.labelVerifyKey1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxVerifyKey1
			// 
			this.textBoxVerifyKey1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxVerifyKey1.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxVerifyKey1.Location = new System.Drawing.Point(123, 34);
			this.textBoxVerifyKey1.MaxLength = 16;
			this.textBoxVerifyKey1.Name = "textBoxVerifyKey1";
			this.textBoxVerifyKey1.PasswordChar = '*';
			this.textBoxVerifyKey1.Size = new System.Drawing.Size(80, 26);
			this.textBoxVerifyKey1.TabIndex = 4;
			this.textBoxVerifyKey1.Text = "0000000000000000";
			this.textBoxVerifyKey1.TextChanged += new System.EventHandler(this.textBoxVerifyKeyI_TextChanged);
			// 
			// pictureBoxVerifyKey2
			// 
			this.pictureBoxVerifyKey2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxVerifyKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxVerifyKey2.Location = new System.Drawing.Point(209, 96);
			this.pictureBoxVerifyKey2.Name = "pictureBoxVerifyKey2";
			this.pictureBoxVerifyKey2.Size = new System.Drawing.Size(26, 25);
			this.pictureBoxVerifyKey2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxVerifyKey2.TabIndex = 15;
			this.pictureBoxVerifyKey2.TabStop = false;
			// 
			// labelVerifyKey2
			// 
			this.labelVerifyKey2.AutoSize = true;
			this.labelVerifyKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelVerifyKey2.Location = new System.Drawing.Point(3, 93);
			this.labelVerifyKey2.Name = "labelVerifyKey2";
			this.labelVerifyKey2.Size = new System.Drawing.Size(114, 31);
			this.labelVerifyKey2.TabIndex = 7;
			this.labelVerifyKey2.Text = "Verify key #2";
			this.labelVerifyKey2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxVerifyKey2
			// 
			this.textBoxVerifyKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxVerifyKey2.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxVerifyKey2.Location = new System.Drawing.Point(123, 96);
			this.textBoxVerifyKey2.MaxLength = 16;
			this.textBoxVerifyKey2.Name = "textBoxVerifyKey2";
			this.textBoxVerifyKey2.PasswordChar = '*';
			this.textBoxVerifyKey2.Size = new System.Drawing.Size(80, 26);
			this.textBoxVerifyKey2.TabIndex = 8;
			this.textBoxVerifyKey2.Text = "0000000000000000";
			this.textBoxVerifyKey2.TextChanged += new System.EventHandler(this.textBoxVerifyKeyII_TextChanged);
			// 
			// pictureBoxKey2
			// 
			this.pictureBoxKey2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxKey2.Location = new System.Drawing.Point(209, 65);
			this.pictureBoxKey2.Name = "pictureBoxKey2";
			this.pictureBoxKey2.Size = new System.Drawing.Size(26, 25);
			this.pictureBoxKey2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxKey2.TabIndex = 12;
			this.pictureBoxKey2.TabStop = false;
			// 
			// labelKey2
			// 
			this.labelKey2.AutoSize = true;
			this.labelKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelKey2.Location = new System.Drawing.Point(3, 62);
			this.labelKey2.Name = "labelKey2";
			this.labelKey2.Size = new System.Drawing.Size(114, 31);
			this.labelKey2.TabIndex = 5;
			this.labelKey2.Text = "Key #2";
			this.labelKey2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxKey2
			// 
			this.textBoxKey2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxKey2.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxKey2.Location = new System.Drawing.Point(123, 65);
			this.textBoxKey2.MaxLength = 16;
			this.textBoxKey2.Name = "textBoxKey2";
			this.textBoxKey2.PasswordChar = '*';
			this.textBoxKey2.Size = new System.Drawing.Size(80, 26);
			this.textBoxKey2.TabIndex = 6;
			this.textBoxKey2.Text = "0000000000000000";
			this.textBoxKey2.TextChanged += new System.EventHandler(this.textBoxKeyII_TextChanged);
			// 
			// pictureBoxVerifyKey3
			// 
			this.pictureBoxVerifyKey3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxVerifyKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxVerifyKey3.Location = new System.Drawing.Point(209, 158);
			this.pictureBoxVerifyKey3.Name = "pictureBoxVerifyKey3";
			this.pictureBoxVerifyKey3.Size = new System.Drawing.Size(26, 27);
			this.pictureBoxVerifyKey3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxVerifyKey3.TabIndex = 21;
			this.pictureBoxVerifyKey3.TabStop = false;
			// 
			// labelVerifyKey3
			// 
			this.labelVerifyKey3.AutoSize = true;
			this.labelVerifyKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelVerifyKey3.Location = new System.Drawing.Point(3, 155);
			this.labelVerifyKey3.Name = "labelVerifyKey3";
			this.labelVerifyKey3.Size = new System.Drawing.Size(114, 33);
			this.labelVerifyKey3.TabIndex = 11;
			this.labelVerifyKey3.Text = "Verify key #3";
			this.labelVerifyKey3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxVerifyKey3
			// 
			this.textBoxVerifyKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxVerifyKey3.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxVerifyKey3.Location = new System.Drawing.Point(123, 158);
			this.textBoxVerifyKey3.MaxLength = 16;
			this.textBoxVerifyKey3.Name = "textBoxVerifyKey3";
			this.textBoxVerifyKey3.PasswordChar = '*';
			this.textBoxVerifyKey3.Size = new System.Drawing.Size(80, 26);
			this.textBoxVerifyKey3.TabIndex = 12;
			this.textBoxVerifyKey3.Text = "0000000000000000";
			this.textBoxVerifyKey3.TextChanged += new System.EventHandler(this.textBoxVerifyKeyIII_TextChanged);
			// 
			// pictureBoxKey3
			// 
			this.pictureBoxKey3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.pictureBoxKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pictureBoxKey3.Location = new System.Drawing.Point(209, 127);
			this.pictureBoxKey3.Name = "pictureBoxKey3";
			this.pictureBoxKey3.Size = new System.Drawing.Size(26, 25);
			this.pictureBoxKey3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxKey3.TabIndex = 18;
			this.pictureBoxKey3.TabStop = false;
			// 
			// labelKey3
			// 
			this.labelKey3.AutoSize = true;
			this.labelKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labelKey3.Location = new System.Drawing.Point(3, 124);
			this.labelKey3.Name = "labelKey3";
			this.labelKey3.Size = new System.Drawing.Size(114, 31);
			this.labelKey3.TabIndex = 9;
			this.labelKey3.Text = "Key #3";
			this.labelKey3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxKey3
			// 
			this.textBoxKey3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.textBoxKey3.Font = new System.Drawing.Font("Courier New", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBoxKey3.Location = new System.Drawing.Point(123, 127);
			this.textBoxKey3.MaxLength = 16;
			this.textBoxKey3.Name = "textBoxKey3";
			this.textBoxKey3.PasswordChar = '*';
			this.textBoxKey3.Size = new System.Drawing.Size(80, 26);
			this.textBoxKey3.TabIndex = 10;
			this.textBoxKey3.Text = "0000000000000000";
			this.textBoxKey3.TextChanged += new System.EventHandler(this.textBoxKeyIII_TextChanged);
			// 
			// tableLayoutPanel
			// 
			this.tableLayoutPanel.AutoSize = true;
			this.tableLayoutPanel.ColumnCount = 2;
			this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel.Controls.Add(this.cancelButton, 1, 1);
			this.tableLayoutPanel.Controls.Add(this.okButton, 0, 1);
			this.tableLayoutPanel.Controls.Add(this.ckcmGroupBox, 0, 0);
			this.tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
			this.tableLayoutPanel.Name = "tableLayoutPanel";
			this.tableLayoutPanel.RowCount = 2;
			this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.tableLayoutPanel.Size = new System.Drawing.Size(304, 251);
			this.tableLayoutPanel.TabIndex = 22;
			// 
			// ckcmGroupBox
			// 
			this.ckcmGroupBox.AutoSize = true;
			this.tableLayoutPanel.SetColumnSpan(this.ckcmGroupBox, 2);
			this.ckcmGroupBox.Controls.Add(this.ckcmTableLayoutPanel);
			this.ckcmGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ckcmGroupBox.Location = new System.Drawing.Point(3, 3);
			this.ckcmGroupBox.Name = "ckcmGroupBox";
			this.ckcmGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
			this.ckcmGroupBox.Size = new System.Drawing.Size(298, 216);
			this.ckcmGroupBox.TabIndex = 15;
			this.ckcmGroupBox.TabStop = false;
			this.ckcmGroupBox.Text = "Contactless master key (CKCM)";
			// 
			// ckcmTableLayoutPanel
			// 
			this.ckcmTableLayoutPanel.AutoSize = true;
			this.ckcmTableLayoutPanel.ColumnCount = 3;
			this.ckcmTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
			this.ckcmTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.ckcmTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxVerifyKey3, 2, 5);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelKey1, 0, 0);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelVerifyKey1, 0, 1);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelKey2, 0, 2);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelVerifyKey2, 0, 3);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelKey3, 0, 4);
			this.ckcmTableLayoutPanel.Controls.Add(this.labelVerifyKey3, 0, 5);
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxKey3, 2, 4);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxVerifyKey3, 1, 5);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxKey3, 1, 4);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxVerifyKey2, 1, 3);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxKey2, 1, 2);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxVerifyKey1, 1, 1);
			this.ckcmTableLayoutPanel.Controls.Add(this.textBoxKey1, 1, 0);
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxVerifyKey2, 2, 3);
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxKey2, 2, 2);
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxVerifyKey1, 2, 1);
			this.ckcmTableLayoutPanel.Controls.Add(this.pictureBoxKey1, 2, 0);
			this.ckcmTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ckcmTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
			this.ckcmTableLayoutPanel.Name = "ckcmTableLayoutPanel";
			this.ckcmTableLayoutPanel.RowCount = 6;
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667F));
			this.ckcmTableLayoutPanel.Size = new System.Drawing.Size(238, 188);
			this.ckcmTableLayoutPanel.TabIndex = 0;
			// 
			// LenelDESFireOptionsForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.CancelButton = this.cancelButton;
			this.ClientSize = new System.Drawing.Size(304, 251);
			this.ControlBox = false;
			this.Controls.Add(this.tableLayoutPanel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.helpProvider.SetHelpKeyword(this, "Lenel-DESFire-Options-Form.html");
			this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "LenelDESFireOptionsForm";
			this.helpProvider.SetShowHelp(this, true);
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Lenel DESFire Options";
			this.Load += new System.EventHandler(this.LenelDESFireOptionsForm_Load);
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey2)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey2)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxVerifyKey3)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxKey3)).EndInit();
			this.tableLayoutPanel.ResumeLayout(false);
			this.tableLayoutPanel.PerformLayout();
			this.ckcmGroupBox.ResumeLayout(false);
			this.ckcmGroupBox.PerformLayout();
			this.ckcmTableLayoutPanel.ResumeLayout(false);
			this.ckcmTableLayoutPanel.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		private System.Windows.Forms.Button okButton;
		private System.Windows.Forms.Button cancelButton;
		private System.Windows.Forms.TextBox textBoxKey1;
		private System.Windows.Forms.Label labelKey1;
		private System.Windows.Forms.PictureBox pictureBoxKey1;
		private System.Windows.Forms.PictureBox pictureBoxVerifyKey1;
		private System.Windows.Forms.Label labelVerifyKey1;
		private System.Windows.Forms.TextBox textBoxVerifyKey1;
		private System.Windows.Forms.PictureBox pictureBoxVerifyKey2;
		private System.Windows.Forms.Label labelVerifyKey2;
		private System.Windows.Forms.TextBox textBoxVerifyKey2;
		private System.Windows.Forms.PictureBox pictureBoxKey2;
		private System.Windows.Forms.Label labelKey2;
		private System.Windows.Forms.TextBox textBoxKey2;
		private System.Windows.Forms.PictureBox pictureBoxVerifyKey3;
		private System.Windows.Forms.Label labelVerifyKey3;
		private System.Windows.Forms.TextBox textBoxVerifyKey3;
		private System.Windows.Forms.PictureBox pictureBoxKey3;
		private System.Windows.Forms.Label labelKey3;
		private System.Windows.Forms.TextBox textBoxKey3;
		private System.Windows.Forms.HelpProvider helpProvider;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel;
		private System.Windows.Forms.GroupBox ckcmGroupBox;
		private System.Windows.Forms.TableLayoutPanel ckcmTableLayoutPanel;
	}
}
