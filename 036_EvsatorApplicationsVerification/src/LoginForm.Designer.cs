using System.Drawing;
using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
	partial class LoginForm
	{
		 private System.ComponentModel.IContainer components;
		 private Button btnCancel;
		 private Button btnOk;
		 private Label userIdLabel;
		 private TextBox textBoxUserId;
		 private TextBox textBoxPassword;
		 private Label passwordLabel;
		 private GroupBox groupBox;
		 private LinkLabel linkLabelNewPassword;
		 private ErrorProvider errorProviderPassword;
		 private ErrorProvider errorProviderUserID;
		 private CheckBox checkBoxFingerprintEnrollment;
		 private StatusStrip statusStrip;
		 private ToolStripStatusLabel toolStripStatusLabel;
		 private TableLayoutPanel tableLayoutPanel;
		 private HelpProvider helpProvider;

		 protected override void Dispose(bool disposing)
		 {
			  if (disposing && components != null)
			  {
					components.Dispose();
			  }
			  base.Dispose(disposing);
		 }

		 private void InitializeComponent()
		 {
			  components = new System.ComponentModel.Container();
			  userIdLabel = new Label();
			  textBoxUserId = new TextBox();
			  textBoxPassword = new TextBox();
			  passwordLabel = new Label();
			  groupBox = new GroupBox();
			  linkLabelNewPassword = new LinkLabel();
			  checkBoxFingerprintEnrollment = new CheckBox();
			  btnOk = new Button();
			  btnCancel = new Button();
			  errorProviderPassword = new ErrorProvider(components);
			  errorProviderUserID = new ErrorProvider(components);
			  statusStrip = new StatusStrip();
			  toolStripStatusLabel = new ToolStripStatusLabel();
			  tableLayoutPanel = new TableLayoutPanel();
			  helpProvider = new HelpProvider();
			  groupBox.SuspendLayout();
			  ((System.ComponentModel.ISupportInitialize) errorProviderPassword).BeginInit();
			  ((System.ComponentModel.ISupportInitialize) errorProviderUserID).BeginInit();
			  statusStrip.SuspendLayout();
			  tableLayoutPanel.SuspendLayout();
			  SuspendLayout();
			  //
			  // userIdLabel
			  //
			  userIdLabel.AutoSize = true;
			  userIdLabel.Location = new Point(37, 52);
			  userIdLabel.Name = "userIdLabel";
			  userIdLabel.Size = new Size(43, 13);
			  userIdLabel.TabIndex = 1;
			  userIdLabel.Text = "User ID";
			  //
			  // textBoxUserId
			  //
			  textBoxUserId.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			  textBoxUserId.Location = new Point(96, 49);
			  textBoxUserId.MaxLength = 128;
			  textBoxUserId.Name = "textBoxUserId";
			  textBoxUserId.Size = new Size(275, 19);
			  textBoxUserId.TabIndex = 2;
			  textBoxUserId.TextChanged += OnChange;
			  //
			  // textBoxPassword
			  //
			  textBoxPassword.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			  textBoxPassword.Location = new Point(96, 74);
			  textBoxPassword.MaxLength = 32;
			  textBoxPassword.Name = "textBoxPassword";
			  textBoxPassword.Size = new Size(275, 19);
			  textBoxPassword.TabIndex = 4;
			  textBoxPassword.UseSystemPasswordChar = true;
			  textBoxPassword.TextChanged += OnChange;
			  //
			  // passwordLabel
			  //
			  passwordLabel.AutoSize = true;
			  passwordLabel.Location = new Point(37, 77);
			  passwordLabel.Name = "passwordLabel";
			  passwordLabel.Size = new Size(53, 13);
			  passwordLabel.TabIndex = 3;
			  passwordLabel.Text = "Password";
			  //
			  // groupBox
			  //
			  groupBox.AutoSize = true;
			  groupBox.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			  tableLayoutPanel.SetColumnSpan(groupBox, 2);
			  groupBox.Controls.Add(linkLabelNewPassword);
			  groupBox.Controls.Add(textBoxUserId);
			  groupBox.Controls.Add(checkBoxFingerprintEnrollment);
			  groupBox.Controls.Add(userIdLabel);
			  groupBox.Controls.Add(textBoxPassword);
			  groupBox.Controls.Add(passwordLabel);
			  groupBox.Dock = DockStyle.Fill;
			  groupBox.Location = new Point(6, 6);
			  groupBox.Name = "groupBox";
			  groupBox.Padding = new Padding(34);
			  groupBox.Size = new Size(408, 147);
			  groupBox.TabIndex = 0;
			  groupBox.TabStop = false;
			  groupBox.Text = "Credentials";
			  //
			  // linkLabelNewPassword
			  //
			  linkLabelNewPassword.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			  linkLabelNewPassword.AutoSize = true;
			  linkLabelNewPassword.Location = new Point(270, 100);
			  linkLabelNewPassword.Name = "linkLabelNewPassword";
			  linkLabelNewPassword.Size = new Size(101, 13);
			  linkLabelNewPassword.TabIndex = 5;
			  linkLabelNewPassword.TabStop = true;
			  linkLabelNewPassword.Text = "Change password...";
			  linkLabelNewPassword.TextAlign = ContentAlignment.MiddleCenter;
			  linkLabelNewPassword.Click += linkLabelNewPassword_Click;
			  //
			  // checkBoxFingerprintEnrollment
			  //
			  checkBoxFingerprintEnrollment.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			  checkBoxFingerprintEnrollment.AutoSize = true;
			  checkBoxFingerprintEnrollment.Location = new Point(96, 99);
			  checkBoxFingerprintEnrollment.Name = "checkBoxFingerprintEnrollment";
			  checkBoxFingerprintEnrollment.Size = new Size(155, 17);
			  checkBoxFingerprintEnrollment.TabIndex = 8;
			  checkBoxFingerprintEnrollment.Text = "Fingerprint logon enrollment";
			  checkBoxFingerprintEnrollment.UseVisualStyleBackColor = true;
			  //
			  // btnOk
			  //
			  btnOk.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			  btnOk.Dock = DockStyle.Right;
			  btnOk.FlatStyle = FlatStyle.System;
			  btnOk.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			  btnOk.ImageAlign = ContentAlignment.MiddleLeft;
			  btnOk.Location = new Point(132, 159);
			  btnOk.Name = "btnOk";
			  btnOk.Size = new Size(75, 23);
			  btnOk.TabIndex = 6;
			  btnOk.Text = "Login";
			  btnOk.UseVisualStyleBackColor = true;
			  btnOk.Click += btnOk_Click;
			  //
			  // btnCancel
			  //
			  btnCancel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			  btnCancel.DialogResult = DialogResult.Cancel;
			  btnCancel.Dock = DockStyle.Left;
			  btnCancel.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			  btnCancel.ImageAlign = ContentAlignment.MiddleLeft;
			  btnCancel.Location = new Point(213, 159);
			  btnCancel.Name = "btnCancel";
			  btnCancel.Size = new Size(75, 23);
			  btnCancel.TabIndex = 7;
			  btnCancel.Text = "Exit";
			  btnCancel.UseVisualStyleBackColor = true;
			  //
			  // errorProviderPassword
			  //
			  errorProviderPassword.BlinkStyle = ErrorBlinkStyle.NeverBlink;
			  errorProviderPassword.ContainerControl = this;
			  //
			  // errorProviderUserID
			  //
			  errorProviderUserID.BlinkStyle = ErrorBlinkStyle.NeverBlink;
			  errorProviderUserID.ContainerControl = this;
			  //
			  // statusStrip
			  //
			  statusStrip.Items.AddRange(new ToolStripItem[] { toolStripStatusLabel });
			  statusStrip.Location = new Point(3, 191);
			  statusStrip.Name = "statusStrip";
			  statusStrip.Size = new Size(420, 22);
			  statusStrip.SizingGrip = false;
			  statusStrip.TabIndex = 9;
			  statusStrip.Text = "statusStrip1";
			  //
			  // toolStripStatusLabel
			  //
			  toolStripStatusLabel.Name = "toolStripStatusLabel";
			  toolStripStatusLabel.Size = new Size(0, 17);
			  //
			  // tableLayoutPanel
			  //
			  tableLayoutPanel.AutoSize = true;
			  tableLayoutPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			  tableLayoutPanel.ColumnCount = 2;
			  tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f));
			  tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f));
			  tableLayoutPanel.Controls.Add(btnCancel, 1, 1);
			  tableLayoutPanel.Controls.Add(btnOk, 0, 1);
			  tableLayoutPanel.Controls.Add(groupBox, 0, 0);
			  tableLayoutPanel.Dock = DockStyle.Fill;
			  tableLayoutPanel.Location = new Point(3, 3);
			  tableLayoutPanel.Name = "tableLayoutPanel";
			  tableLayoutPanel.Padding = new Padding(3);
			  tableLayoutPanel.RowCount = 2;
			  tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
			  tableLayoutPanel.RowStyles.Add(new RowStyle());
			  tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
			  tableLayoutPanel.Size = new Size(420, 188);
			  tableLayoutPanel.TabIndex = 11;
			  //
			  // LoginForm
			  //
			  AcceptButton = btnOk;
			  AutoScaleDimensions = new SizeF(96f, 96f);
			  AutoScaleMode = AutoScaleMode.Dpi;
			  BackColor = SystemColors.Control;
			  CancelButton = btnCancel;
			  ClientSize = new Size(426, 216);
			  Controls.Add(tableLayoutPanel);
			  Controls.Add(statusStrip);
			  Font = new Font("Microsoft Sans Serif", 7.8f);
			  ForeColor = SystemColors.ControlText;
			  FormBorderStyle = FormBorderStyle.FixedSingle;
			  helpProvider.SetHelpKeyword(this, "Login-Form.html");
			  helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
			  Margin = new Padding(3, 2, 3, 2);
			  MaximizeBox = false;
			  MinimizeBox = false;
			  Name = "LoginForm";
			  Padding = new Padding(3);
			  helpProvider.SetShowHelp(this, true);
			  StartPosition = FormStartPosition.CenterScreen;
			  Text = "pivCLASS Login";
			  FormClosing += LoginForm_Closing;
			  Load += LoginForm_Load;
			  KeyDown += LoginForm_KeyDown;
			  groupBox.ResumeLayout(false);
			  groupBox.PerformLayout();
			  ((System.ComponentModel.ISupportInitialize) errorProviderPassword).EndInit();
			  ((System.ComponentModel.ISupportInitialize) errorProviderUserID).EndInit();
			  statusStrip.ResumeLayout(false);
			  statusStrip.PerformLayout();
			  tableLayoutPanel.ResumeLayout(false);
			  tableLayoutPanel.PerformLayout();
			  ResumeLayout(false);
			  PerformLayout();
		 }
	}
}
