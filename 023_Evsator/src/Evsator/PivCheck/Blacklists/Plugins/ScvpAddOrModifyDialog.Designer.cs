using System;
using System.Threading;
using System.Windows.Forms;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Helpers;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    partial class ScvpAddOrModifyDialog
    {
        #region Windows Form Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private Button _OKButton;
        private Button _CancelButton;
        private TextBox _RequestorTextTextBox;
        private Label _RequestorTextLabel;
        private Button _ScvpServerTestButton;
        private Button _GenerateKeyButton;
        private CheckBox _ValidateResponseCheckBox;
        private TextBox _ClientTlsCertPasswordTextBox;
        private Label _ClientTlsCertPasswordLabel;
        private TextBox _ClientTlsCertTextBox;
        private Button _ClientTlsCertBrowseButton;
        private Label _ClientTlsCertLabel;
        private CheckBox _UseClientTlsCertCheckBox;
        private TextBox _SigningCertPasswordTextBox;
        private Label _SigningCertPasswordLabel;
        private Button _SigningCertBrowseButton;
        private TextBox _SigningCertTextBox;
        private Label _SigningCertLabel;
        private CheckBox _SignScvpRequestCheckBox;
        private CheckBox _UseNonceCheckBox;
        private CheckBox _ValidateServerTlsCertCheckBox;
        private TextBox _ScvpServerUrlTextBox;
        private Label label1;
        private volatile bool updating;
        private NumericUpDown _TimeoutNumericUpDown;
        private Label _TimeoutLabel;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.TableLayoutPanel formTableLayoutPanel;
        private System.Windows.Forms.GroupBox _ScvpParametersGroupBox;
        private System.Windows.Forms.GroupBox _SigningCertParametersGroupBox;
        private System.Windows.Forms.GroupBox _TlsCertParametersGroupBox;
        private System.Windows.Forms.TableLayoutPanel _ScvpParametersTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel _SigningCertParametersTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel _SslCertParametersTableLayoutPanel;
        private System.Windows.Forms.Label _TimeoutSecondsLabel;
        private System.Windows.Forms.Button _GenerateTlsKeyButton;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose( bool disposing )
        {
            if( disposing && ( components != null ) )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this._OKButton = new System.Windows.Forms.Button();
            this._CancelButton = new System.Windows.Forms.Button();
            this._TimeoutNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this._TimeoutLabel = new System.Windows.Forms.Label();
            this._RequestorTextTextBox = new System.Windows.Forms.TextBox();
            this._RequestorTextLabel = new System.Windows.Forms.Label();
            this._ScvpServerTestButton = new System.Windows.Forms.Button();
            this._GenerateKeyButton = new System.Windows.Forms.Button();
            this._ValidateResponseCheckBox = new System.Windows.Forms.CheckBox();
            this._ClientTlsCertPasswordTextBox = new System.Windows.Forms.TextBox();
            this._ClientTlsCertPasswordLabel = new System.Windows.Forms.Label();
            this._ClientTlsCertTextBox = new System.Windows.Forms.TextBox();
            this._ClientTlsCertBrowseButton = new System.Windows.Forms.Button();
            this._ClientTlsCertLabel = new System.Windows.Forms.Label();
            this._UseClientTlsCertCheckBox = new System.Windows.Forms.CheckBox();
            this._SigningCertPasswordTextBox = new System.Windows.Forms.TextBox();
            this._SigningCertPasswordLabel = new System.Windows.Forms.Label();
            this._SigningCertBrowseButton = new System.Windows.Forms.Button();
            this._SigningCertTextBox = new System.Windows.Forms.TextBox();
            this._SigningCertLabel = new System.Windows.Forms.Label();
            this._SignScvpRequestCheckBox = new System.Windows.Forms.CheckBox();
            this._UseNonceCheckBox = new System.Windows.Forms.CheckBox();
            this._ValidateServerTlsCertCheckBox = new System.Windows.Forms.CheckBox();
            this._ScvpServerUrlTextBox = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.formTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._ScvpParametersGroupBox = new System.Windows.Forms.GroupBox();
            this._ScvpParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._TimeoutSecondsLabel = new System.Windows.Forms.Label();
            this._SigningCertParametersGroupBox = new System.Windows.Forms.GroupBox();
            this._SigningCertParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._TlsCertParametersGroupBox = new System.Windows.Forms.GroupBox();
            this._SslCertParametersTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._GenerateTlsKeyButton = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this._TimeoutNumericUpDown)).BeginInit();
            this.formTableLayoutPanel.SuspendLayout();
            this._ScvpParametersGroupBox.SuspendLayout();
            this._ScvpParametersTableLayoutPanel.SuspendLayout();
            this._SigningCertParametersGroupBox.SuspendLayout();
            this._SigningCertParametersTableLayoutPanel.SuspendLayout();
            this._TlsCertParametersGroupBox.SuspendLayout();
            this._SslCertParametersTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // _OKButton
            // 
            this._OKButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this._OKButton.Dock = System.Windows.Forms.DockStyle.Right;
            this._OKButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._OKButton.Location = new System.Drawing.Point(149, 514);
            this._OKButton.Name = "_OKButton";
            this._OKButton.Size = new System.Drawing.Size(100, 23);
            this._OKButton.TabIndex = 17;
            this._OKButton.Text = "OK";
            // 
            // _CancelButton
            // 
            this._CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._CancelButton.Dock = System.Windows.Forms.DockStyle.Left;
            this._CancelButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._CancelButton.Location = new System.Drawing.Point(255, 514);
            this._CancelButton.Name = "_CancelButton";
            this._CancelButton.Size = new System.Drawing.Size(100, 23);
            this._CancelButton.TabIndex = 18;
            this._CancelButton.Text = "Cancel";
            // 
            // _TimeoutNumericUpDown
            // 
            this._TimeoutNumericUpDown.Font = new System.Drawing.Font("Tahoma", 8F);
            this._TimeoutNumericUpDown.Location = new System.Drawing.Point(123, 55);
            this._TimeoutNumericUpDown.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this._TimeoutNumericUpDown.Name = "_TimeoutNumericUpDown";
            this._TimeoutNumericUpDown.Size = new System.Drawing.Size(69, 20);
            this._TimeoutNumericUpDown.TabIndex = 3;
            // 
            // _TimeoutLabel
            // 
            this._TimeoutLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TimeoutLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._TimeoutLabel.Location = new System.Drawing.Point(3, 52);
            this._TimeoutLabel.Name = "_TimeoutLabel";
            this._TimeoutLabel.Size = new System.Drawing.Size(114, 26);
            this._TimeoutLabel.TabIndex = 4;
            this._TimeoutLabel.Text = "Timeout";
            this._TimeoutLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _RequestorTextTextBox
            // 
            this._ScvpParametersTableLayoutPanel.SetColumnSpan(this._RequestorTextTextBox, 2);
            this._RequestorTextTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._RequestorTextTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._RequestorTextTextBox.Location = new System.Drawing.Point(123, 29);
            this._RequestorTextTextBox.Name = "_RequestorTextTextBox";
            this._RequestorTextTextBox.Size = new System.Drawing.Size(312, 20);
            this._RequestorTextTextBox.TabIndex = 14;
            // 
            // _RequestorTextLabel
            // 
            this._RequestorTextLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._RequestorTextLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._RequestorTextLabel.Location = new System.Drawing.Point(3, 26);
            this._RequestorTextLabel.Name = "_RequestorTextLabel";
            this._RequestorTextLabel.Size = new System.Drawing.Size(114, 26);
            this._RequestorTextLabel.TabIndex = 15;
            this._RequestorTextLabel.Text = "Requestor text";
            this._RequestorTextLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _ScvpServerTestButton
            // 
            this._ScvpParametersTableLayoutPanel.SetColumnSpan(this._ScvpServerTestButton, 3);
            this._ScvpServerTestButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ScvpServerTestButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ScvpServerTestButton.Location = new System.Drawing.Point(3, 111);
            this._ScvpServerTestButton.Name = "_ScvpServerTestButton";
            this._ScvpServerTestButton.Size = new System.Drawing.Size(432, 23);
            this._ScvpServerTestButton.TabIndex = 2;
            this._ScvpServerTestButton.Text = "Test";
            this._ScvpServerTestButton.Click += new System.EventHandler(this._ScvpServerTestButton_Click);
            // 
            // _GenerateKeyButton
            // 
            this._SigningCertParametersTableLayoutPanel.SetColumnSpan(this._GenerateKeyButton, 3);
            this._GenerateKeyButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._GenerateKeyButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._GenerateKeyButton.Location = new System.Drawing.Point(3, 110);
            this._GenerateKeyButton.Name = "_GenerateKeyButton";
            this._GenerateKeyButton.Size = new System.Drawing.Size(432, 23);
            this._GenerateKeyButton.TabIndex = 16;
            this._GenerateKeyButton.Text = "Generate signing certificate...";
            this._GenerateKeyButton.Click += new System.EventHandler(this._GenerateKeyButton_Click);
            // 
            // _ValidateResponseCheckBox
            // 
            this._SigningCertParametersTableLayoutPanel.SetColumnSpan(this._ValidateResponseCheckBox, 3);
            this._ValidateResponseCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ValidateResponseCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ValidateResponseCheckBox.Location = new System.Drawing.Point(3, 29);
            this._ValidateResponseCheckBox.Name = "_ValidateResponseCheckBox";
            this._ValidateResponseCheckBox.Size = new System.Drawing.Size(432, 20);
            this._ValidateResponseCheckBox.TabIndex = 15;
            this._ValidateResponseCheckBox.Text = "Validate SCVP response signature";
            // 
            // _ClientTlsCertPasswordTextBox
            // 
            this._SslCertParametersTableLayoutPanel.SetColumnSpan(this._ClientTlsCertPasswordTextBox, 2);
            this._ClientTlsCertPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ClientTlsCertPasswordTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ClientTlsCertPasswordTextBox.Location = new System.Drawing.Point(123, 84);
            this._ClientTlsCertPasswordTextBox.Name = "_ClientTlsCertPasswordTextBox";
            this._ClientTlsCertPasswordTextBox.PasswordChar = '*';
            this._ClientTlsCertPasswordTextBox.Size = new System.Drawing.Size(312, 20);
            this._ClientTlsCertPasswordTextBox.TabIndex = 13;
            // 
            // _ClientTlsCertPasswordLabel
            // 
            this._ClientTlsCertPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ClientTlsCertPasswordLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ClientTlsCertPasswordLabel.Location = new System.Drawing.Point(3, 81);
            this._ClientTlsCertPasswordLabel.Name = "_ClientTlsCertPasswordLabel";
            this._ClientTlsCertPasswordLabel.Size = new System.Drawing.Size(114, 26);
            this._ClientTlsCertPasswordLabel.TabIndex = 17;
            this._ClientTlsCertPasswordLabel.Text = "Password";
            this._ClientTlsCertPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _ClientTlsCertTextBox
            // 
            this._ClientTlsCertTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ClientTlsCertTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ClientTlsCertTextBox.Location = new System.Drawing.Point(123, 55);
            this._ClientTlsCertTextBox.Name = "_ClientTlsCertTextBox";
            this._ClientTlsCertTextBox.Size = new System.Drawing.Size(231, 20);
            this._ClientTlsCertTextBox.TabIndex = 11;
            // 
            // _ClientTlsCertBrowseButton
            // 
            this._ClientTlsCertBrowseButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ClientTlsCertBrowseButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ClientTlsCertBrowseButton.Location = new System.Drawing.Point(360, 55);
            this._ClientTlsCertBrowseButton.Name = "_ClientTlsCertBrowseButton";
            this._ClientTlsCertBrowseButton.Size = new System.Drawing.Size(75, 23);
            this._ClientTlsCertBrowseButton.TabIndex = 12;
            this._ClientTlsCertBrowseButton.Text = "Browse...";
            this._ClientTlsCertBrowseButton.Click += new System.EventHandler(this._ClientCertBrowseButton_Click);
            // 
            // _ClientTlsCertLabel
            // 
            this._ClientTlsCertLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ClientTlsCertLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ClientTlsCertLabel.Location = new System.Drawing.Point(3, 52);
            this._ClientTlsCertLabel.Name = "_ClientTlsCertLabel";
            this._ClientTlsCertLabel.Size = new System.Drawing.Size(114, 29);
            this._ClientTlsCertLabel.TabIndex = 18;
            this._ClientTlsCertLabel.Text = "Client TLS certificate";
            this._ClientTlsCertLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _UseClientTlsCertCheckBox
            // 
            this._SslCertParametersTableLayoutPanel.SetColumnSpan(this._UseClientTlsCertCheckBox, 3);
            this._UseClientTlsCertCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._UseClientTlsCertCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._UseClientTlsCertCheckBox.Location = new System.Drawing.Point(3, 3);
            this._UseClientTlsCertCheckBox.Name = "_UseClientTlsCertCheckBox";
            this._UseClientTlsCertCheckBox.Size = new System.Drawing.Size(432, 20);
            this._UseClientTlsCertCheckBox.TabIndex = 10;
            this._UseClientTlsCertCheckBox.Text = "Use client TLS certificate";
            this._UseClientTlsCertCheckBox.CheckStateChanged += new System.EventHandler(this._UseClientSslCertCheckBox_CheckStateChanged);
            this._UseClientTlsCertCheckBox.EnabledChanged += new System.EventHandler(this._UseClientSslCertCheckBox_EnabledChanged);
            // 
            // _SigningCertPasswordTextBox
            // 
            this._SigningCertParametersTableLayoutPanel.SetColumnSpan(this._SigningCertPasswordTextBox, 2);
            this._SigningCertPasswordTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertPasswordTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SigningCertPasswordTextBox.Location = new System.Drawing.Point(123, 84);
            this._SigningCertPasswordTextBox.Name = "_SigningCertPasswordTextBox";
            this._SigningCertPasswordTextBox.PasswordChar = '*';
            this._SigningCertPasswordTextBox.Size = new System.Drawing.Size(312, 20);
            this._SigningCertPasswordTextBox.TabIndex = 9;
            // 
            // _SigningCertPasswordLabel
            // 
            this._SigningCertPasswordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertPasswordLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SigningCertPasswordLabel.Location = new System.Drawing.Point(3, 81);
            this._SigningCertPasswordLabel.Name = "_SigningCertPasswordLabel";
            this._SigningCertPasswordLabel.Size = new System.Drawing.Size(114, 26);
            this._SigningCertPasswordLabel.TabIndex = 19;
            this._SigningCertPasswordLabel.Text = "Password";
            this._SigningCertPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _SigningCertBrowseButton
            // 
            this._SigningCertBrowseButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertBrowseButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SigningCertBrowseButton.Location = new System.Drawing.Point(360, 55);
            this._SigningCertBrowseButton.Name = "_SigningCertBrowseButton";
            this._SigningCertBrowseButton.Size = new System.Drawing.Size(75, 23);
            this._SigningCertBrowseButton.TabIndex = 8;
            this._SigningCertBrowseButton.Text = "Browse...";
            this._SigningCertBrowseButton.Click += new System.EventHandler(this._SigningCertBrowseButton_Click);
            // 
            // _SigningCertTextBox
            // 
            this._SigningCertTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SigningCertTextBox.Location = new System.Drawing.Point(123, 55);
            this._SigningCertTextBox.Name = "_SigningCertTextBox";
            this._SigningCertTextBox.Size = new System.Drawing.Size(231, 20);
            this._SigningCertTextBox.TabIndex = 7;
            // 
            // _SigningCertLabel
            // 
            this._SigningCertLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertLabel.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SigningCertLabel.Location = new System.Drawing.Point(3, 52);
            this._SigningCertLabel.Name = "_SigningCertLabel";
            this._SigningCertLabel.Size = new System.Drawing.Size(114, 29);
            this._SigningCertLabel.TabIndex = 20;
            this._SigningCertLabel.Text = "Signing certificate";
            this._SigningCertLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _SignScvpRequestCheckBox
            // 
            this._SigningCertParametersTableLayoutPanel.SetColumnSpan(this._SignScvpRequestCheckBox, 3);
            this._SignScvpRequestCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SignScvpRequestCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._SignScvpRequestCheckBox.Location = new System.Drawing.Point(3, 3);
            this._SignScvpRequestCheckBox.Name = "_SignScvpRequestCheckBox";
            this._SignScvpRequestCheckBox.Size = new System.Drawing.Size(432, 20);
            this._SignScvpRequestCheckBox.TabIndex = 6;
            this._SignScvpRequestCheckBox.Text = "Sign SCVP request";
            this._SignScvpRequestCheckBox.CheckStateChanged += new System.EventHandler(this._SignScvpRequestCheckBox_CheckStateChanged);
            // 
            // _UseNonceCheckBox
            // 
            this._ScvpParametersTableLayoutPanel.SetColumnSpan(this._UseNonceCheckBox, 3);
            this._UseNonceCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._UseNonceCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._UseNonceCheckBox.Location = new System.Drawing.Point(3, 81);
            this._UseNonceCheckBox.Name = "_UseNonceCheckBox";
            this._UseNonceCheckBox.Size = new System.Drawing.Size(432, 24);
            this._UseNonceCheckBox.TabIndex = 5;
            this._UseNonceCheckBox.Text = "Use Nonce";
            // 
            // _ValidateServerTlsCertCheckBox
            // 
            this._SslCertParametersTableLayoutPanel.SetColumnSpan(this._ValidateServerTlsCertCheckBox, 3);
            this._ValidateServerTlsCertCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ValidateServerTlsCertCheckBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ValidateServerTlsCertCheckBox.Location = new System.Drawing.Point(3, 29);
            this._ValidateServerTlsCertCheckBox.Name = "_ValidateServerTlsCertCheckBox";
            this._ValidateServerTlsCertCheckBox.Size = new System.Drawing.Size(432, 20);
            this._ValidateServerTlsCertCheckBox.TabIndex = 4;
            this._ValidateServerTlsCertCheckBox.Text = "Validate Server TLS Certificate";
            // 
            // _ScvpServerUrlTextBox
            // 
            this._ScvpParametersTableLayoutPanel.SetColumnSpan(this._ScvpServerUrlTextBox, 2);
            this._ScvpServerUrlTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ScvpServerUrlTextBox.Font = new System.Drawing.Font("Tahoma", 8F);
            this._ScvpServerUrlTextBox.Location = new System.Drawing.Point(123, 3);
            this._ScvpServerUrlTextBox.Name = "_ScvpServerUrlTextBox";
            this._ScvpServerUrlTextBox.Size = new System.Drawing.Size(312, 20);
            this._ScvpServerUrlTextBox.TabIndex = 1;
            this._ScvpServerUrlTextBox.TextChanged += new System.EventHandler(this._ScvpServerUrlTextBox_TextChanged);
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label1.Font = new System.Drawing.Font("Tahoma", 8F);
            this.label1.Location = new System.Drawing.Point(3, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(114, 26);
            this.label1.TabIndex = 21;
            this.label1.Text = "SCVP Server URL";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // formTableLayoutPanel
            // 
            this.formTableLayoutPanel.ColumnCount = 2;
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.formTableLayoutPanel.Controls.Add(this._CancelButton, 1, 4);
            this.formTableLayoutPanel.Controls.Add(this._OKButton, 0, 4);
            this.formTableLayoutPanel.Controls.Add(this._ScvpParametersGroupBox, 0, 0);
            this.formTableLayoutPanel.Controls.Add(this._SigningCertParametersGroupBox, 0, 1);
            this.formTableLayoutPanel.Controls.Add(this._TlsCertParametersGroupBox, 0, 2);
            this.formTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.formTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.formTableLayoutPanel.Name = "formTableLayoutPanel";
            this.formTableLayoutPanel.RowCount = 5;
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.formTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.formTableLayoutPanel.Size = new System.Drawing.Size(504, 540);
            this.formTableLayoutPanel.TabIndex = 19;
            // 
            // _ScvpParametersGroupBox
            // 
            this._ScvpParametersGroupBox.AutoSize = true;
            this.formTableLayoutPanel.SetColumnSpan(this._ScvpParametersGroupBox, 2);
            this._ScvpParametersGroupBox.Controls.Add(this._ScvpParametersTableLayoutPanel);
            this._ScvpParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ScvpParametersGroupBox.Location = new System.Drawing.Point(3, 3);
            this._ScvpParametersGroupBox.Name = "_ScvpParametersGroupBox";
            this._ScvpParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this._ScvpParametersGroupBox.Size = new System.Drawing.Size(498, 165);
            this._ScvpParametersGroupBox.TabIndex = 19;
            this._ScvpParametersGroupBox.TabStop = false;
            this._ScvpParametersGroupBox.Text = "SCVP parameters";
            // 
            // _ScvpParametersTableLayoutPanel
            // 
            this._ScvpParametersTableLayoutPanel.AutoSize = true;
            this._ScvpParametersTableLayoutPanel.ColumnCount = 3;
            this._ScvpParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this._ScvpParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
            this._ScvpParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._RequestorTextTextBox, 1, 1);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._TimeoutNumericUpDown, 1, 2);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._RequestorTextLabel, 0, 1);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this.label1, 0, 0);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._ScvpServerUrlTextBox, 1, 0);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._ScvpServerTestButton, 0, 4);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._TimeoutLabel, 0, 2);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._UseNonceCheckBox, 0, 3);
            this._ScvpParametersTableLayoutPanel.Controls.Add(this._TimeoutSecondsLabel, 2, 2);
            this._ScvpParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._ScvpParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
            this._ScvpParametersTableLayoutPanel.Name = "_ScvpParametersTableLayoutPanel";
            this._ScvpParametersTableLayoutPanel.RowCount = 5;
            this._ScvpParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._ScvpParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._ScvpParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._ScvpParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._ScvpParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._ScvpParametersTableLayoutPanel.Size = new System.Drawing.Size(438, 137);
            this._ScvpParametersTableLayoutPanel.TabIndex = 0;
            // 
            // _TimeoutSecondsLabel
            // 
            this._TimeoutSecondsLabel.AutoSize = true;
            this._TimeoutSecondsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TimeoutSecondsLabel.Location = new System.Drawing.Point(198, 52);
            this._TimeoutSecondsLabel.Name = "_TimeoutSecondsLabel";
            this._TimeoutSecondsLabel.Size = new System.Drawing.Size(237, 26);
            this._TimeoutSecondsLabel.TabIndex = 22;
            this._TimeoutSecondsLabel.Text = "seconds";
            this._TimeoutSecondsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _SigningCertParametersGroupBox
            // 
            this._SigningCertParametersGroupBox.AutoSize = true;
            this.formTableLayoutPanel.SetColumnSpan(this._SigningCertParametersGroupBox, 2);
            this._SigningCertParametersGroupBox.Controls.Add(this._SigningCertParametersTableLayoutPanel);
            this._SigningCertParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertParametersGroupBox.Location = new System.Drawing.Point(3, 174);
            this._SigningCertParametersGroupBox.Name = "_SigningCertParametersGroupBox";
            this._SigningCertParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this._SigningCertParametersGroupBox.Size = new System.Drawing.Size(498, 164);
            this._SigningCertParametersGroupBox.TabIndex = 20;
            this._SigningCertParametersGroupBox.TabStop = false;
            this._SigningCertParametersGroupBox.Text = "Signing certificate parameters";
            // 
            // _SigningCertParametersTableLayoutPanel
            // 
            this._SigningCertParametersTableLayoutPanel.AutoSize = true;
            this._SigningCertParametersTableLayoutPanel.ColumnCount = 3;
            this._SigningCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this._SigningCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this._SigningCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SignScvpRequestCheckBox, 0, 0);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._GenerateKeyButton, 0, 4);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SigningCertLabel, 0, 2);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._ValidateResponseCheckBox, 0, 1);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SigningCertBrowseButton, 2, 2);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SigningCertTextBox, 1, 2);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SigningCertPasswordLabel, 0, 3);
            this._SigningCertParametersTableLayoutPanel.Controls.Add(this._SigningCertPasswordTextBox, 1, 3);
            this._SigningCertParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SigningCertParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
            this._SigningCertParametersTableLayoutPanel.Name = "_SigningCertParametersTableLayoutPanel";
            this._SigningCertParametersTableLayoutPanel.RowCount = 5;
            this._SigningCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SigningCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SigningCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SigningCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SigningCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SigningCertParametersTableLayoutPanel.Size = new System.Drawing.Size(438, 136);
            this._SigningCertParametersTableLayoutPanel.TabIndex = 1;
            // 
            // _TlsCertParametersGroupBox
            // 
            this._TlsCertParametersGroupBox.AutoSize = true;
            this.formTableLayoutPanel.SetColumnSpan(this._TlsCertParametersGroupBox, 2);
            this._TlsCertParametersGroupBox.Controls.Add(this._SslCertParametersTableLayoutPanel);
            this._TlsCertParametersGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._TlsCertParametersGroupBox.Location = new System.Drawing.Point(3, 344);
            this._TlsCertParametersGroupBox.Name = "_TlsCertParametersGroupBox";
            this._TlsCertParametersGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
            this._TlsCertParametersGroupBox.Size = new System.Drawing.Size(498, 164);
            this._TlsCertParametersGroupBox.TabIndex = 21;
            this._TlsCertParametersGroupBox.TabStop = false;
            this._TlsCertParametersGroupBox.Text = "TLS certificate parameters";
            // 
            // _SslCertParametersTableLayoutPanel
            // 
            this._SslCertParametersTableLayoutPanel.AutoSize = true;
            this._SslCertParametersTableLayoutPanel.ColumnCount = 3;
            this._SslCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
            this._SslCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this._SslCertParametersTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._GenerateTlsKeyButton, 0, 4);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._UseClientTlsCertCheckBox, 0, 0);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ClientTlsCertPasswordTextBox, 1, 3);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ValidateServerTlsCertCheckBox, 0, 1);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ClientTlsCertPasswordLabel, 0, 3);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ClientTlsCertLabel, 0, 2);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ClientTlsCertTextBox, 1, 2);
            this._SslCertParametersTableLayoutPanel.Controls.Add(this._ClientTlsCertBrowseButton, 2, 2);
            this._SslCertParametersTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this._SslCertParametersTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
            this._SslCertParametersTableLayoutPanel.Name = "_SslCertParametersTableLayoutPanel";
            this._SslCertParametersTableLayoutPanel.RowCount = 5;
            this._SslCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SslCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SslCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SslCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SslCertParametersTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this._SslCertParametersTableLayoutPanel.Size = new System.Drawing.Size(438, 136);
            this._SslCertParametersTableLayoutPanel.TabIndex = 1;
            // 
            // _GenerateTlsKeyButton
            // 
            this._SslCertParametersTableLayoutPanel.SetColumnSpan(this._GenerateTlsKeyButton, 3);
            this._GenerateTlsKeyButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this._GenerateTlsKeyButton.Font = new System.Drawing.Font("Tahoma", 8F);
            this._GenerateTlsKeyButton.Location = new System.Drawing.Point(3, 110);
            this._GenerateTlsKeyButton.Name = "_GenerateTlsKeyButton";
            this._GenerateTlsKeyButton.Size = new System.Drawing.Size(432, 23);
            this._GenerateTlsKeyButton.TabIndex = 19;
            this._GenerateTlsKeyButton.Text = "Generate TLS certificate...";
            this._GenerateTlsKeyButton.Click += new System.EventHandler(this._GenerateSslKeyButton_Click);
            // 
            // ScvpAddOrModifyDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(504, 540);
            this.ControlBox = false;
            this.Controls.Add(this.formTableLayoutPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, "Add-or-Modify-SCVP-Form.html");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ScvpAddOrModifyDialog";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Add or Modify SCVP";
            ((System.ComponentModel.ISupportInitialize)(this._TimeoutNumericUpDown)).EndInit();
            this.formTableLayoutPanel.ResumeLayout(false);
            this.formTableLayoutPanel.PerformLayout();
            this._ScvpParametersGroupBox.ResumeLayout(false);
            this._ScvpParametersGroupBox.PerformLayout();
            this._ScvpParametersTableLayoutPanel.ResumeLayout(false);
            this._ScvpParametersTableLayoutPanel.PerformLayout();
            this._SigningCertParametersGroupBox.ResumeLayout(false);
            this._SigningCertParametersGroupBox.PerformLayout();
            this._SigningCertParametersTableLayoutPanel.ResumeLayout(false);
            this._SigningCertParametersTableLayoutPanel.PerformLayout();
            this._TlsCertParametersGroupBox.ResumeLayout(false);
            this._TlsCertParametersGroupBox.PerformLayout();
            this._SslCertParametersTableLayoutPanel.ResumeLayout(false);
            this._SslCertParametersTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion
        #endregion
    }
}
