/*
 * Presents seven checkboxes that choose which PACS events are sent. Each box's Checked state is
 * exposed as a bool property, and each box is enabled or disabled according to the MultiPACS flag
 * and the capability collection. DoControlSensitivity recomputes every Enabled flag, and it is
 * called by the constructor, the MultiPACS and PacsCapabilities setters and every CheckedChanged
 * handler. A box is enabled when MultiPACS is true or the collection contains its matching
 * capability, and the access granted box also needs the reader message box checked. Disabling a
 * box leaves its Checked value, and so its property, unchanged.
 */
namespace Evsator.Applications.Verification
{
	using System.Collections.Generic;
	using System.Collections.ObjectModel;
	using Evsator.Application.Framework;
	using System.ComponentModel;
	using System.Windows.Forms;

	public class PacsEventsConfig : UserControl
	{
		#region Private data

		/// <summary>
		/// Readonly, so the getter hands out the same instance each time and the setter refills it
		/// in place. Items added through the getter do not refresh the Enabled flags until
		/// DoControlSensitivity runs again.
		/// </summary>
		readonly ICollection<PacsCapability> mPacsCapabilities = new Collection<PacsCapability>();
		/// <summary>
		/// When true, DoControlSensitivity ignores the capability collection and enables every box,
		/// except that the access granted box still needs the reader message box checked.
		/// </summary>
		bool mMultiPACS;

		private IContainer components;
		private GroupBox pacsEventsGroupBox;
		private CheckBox sendCardValidationEventsCheckBox;
		private CheckBox sendCardValidationFailedEventsCheckBox;
		private TableLayoutPanel pacsEventsTableLayoutPanel;
		private CheckBox sendReaderMessageEventsCheckBox;
		private CheckBox sendAccessGrantedMessageEventsCheckBox;
		private CheckBox sendCredentialValidationErrorEventsCheckBox;
		private CheckBox sendCredentialRevokedEventsCheckBox;
		private CheckBox sendCredentialActivatedEventsCheckBox;

		#endregion

		public PacsEventsConfig()
		{
			this.InitializeComponent();
			// Must follow InitializeComponent, which creates the checkboxes that
			// DoControlSensitivity reads and writes.
			this.DoControlSensitivity();
		}

		#region Public

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool MultiPACS
		{
			get
			{
				return this.mMultiPACS;
			}
			set
			{
				this.mMultiPACS = value;
				this.DoControlSensitivity();
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ICollection<PacsCapability> PacsCapabilities
		{
			get
			{
				return this.mPacsCapabilities;
			}
			set
			{
				// Copies the given items rather than keeping the caller's collection. A null value
				// leaves the collection empty, which disables every box while MultiPACS is false.
				this.mPacsCapabilities.Clear();
				if (value != null)
				{
					foreach (PacsCapability capability in value)
					{
						this.mPacsCapabilities.Add(capability);
					}
				}
				this.DoControlSensitivity();
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendCardValidationEvents
		{
			get
			{
				return this.sendCardValidationEventsCheckBox.Checked;
			}
			set
			{
				this.sendCardValidationEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendCardValidationFailedEvents
		{
			get
			{
				return this.sendCardValidationFailedEventsCheckBox.Checked;
			}
			set
			{
				this.sendCardValidationFailedEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendCredentialActivatedEvents
		{
			get
			{
				return this.sendCredentialActivatedEventsCheckBox.Checked;
			}
			set
			{
				this.sendCredentialActivatedEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendCredentialRevokedEvents
		{
			get
			{
				return this.sendCredentialRevokedEventsCheckBox.Checked;
			}
			set
			{
				this.sendCredentialRevokedEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendCredentialValidationErrorEvents
		{
			get
			{
				return this.sendCredentialValidationErrorEventsCheckBox.Checked;
			}
			set
			{
				this.sendCredentialValidationErrorEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendAccessGrantedMessageEvents
		{
			get
			{
				return this.sendAccessGrantedMessageEventsCheckBox.Checked;
			}
			set
			{
				this.sendAccessGrantedMessageEventsCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool SendReaderMessageEvents
		{
			get
			{
				return this.sendReaderMessageEventsCheckBox.Checked;
			}
			set
			{
				// Setting a different value raises CheckedChanged, so assigning this property also
				// re-evaluates whether the access granted box is enabled.
				this.sendReaderMessageEventsCheckBox.Checked = value;
			}
		}

		#endregion

		#region Private

		private void DoControlSensitivity()
		{
			// Example: with MultiPACS false, capabilities holding only SendReaderMessage and the
			// reader box unchecked, this gives false. Checking the reader box raises
			// CheckedChanged, this method runs again and the access granted box becomes enabled.
			this.sendAccessGrantedMessageEventsCheckBox.Enabled = this.sendReaderMessageEventsCheckBox.Checked && (this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendReaderMessage));
			this.sendCardValidationEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendCardValidationEvent);
			this.sendCardValidationFailedEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendCardValidationFailedEvent);
			this.sendCredentialActivatedEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendCredentialActivatedEvent);
			this.sendCredentialRevokedEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendCredentialRevokedEvent);
			this.sendCredentialValidationErrorEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendCredentialValidationErrorEvent);
			this.sendReaderMessageEventsCheckBox.Enabled = this.MultiPACS || this.PacsCapabilities.Contains(PacsCapability.SendReaderMessage);
		}

		#endregion

		#region UI event handlers

		private void sendAccessGrantedMessageEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		private void sendCardValidationEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		/// <summary>
		/// In InitializeComponent this handler is attached to the reader message box, so toggling
		/// that box re-evaluates the access granted box.
		/// </summary>
		private void sendCardValidationFailedEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		private void sendCredentialActivatedEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		private void sendCredentialRevokedEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		private void sendCredentialValidationErrorEventsCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		/// <summary>
		/// Attached in InitializeComponent to the card validation failed box.
		/// </summary>
		private void sendFailedValidationEventCheckBox_CheckedChanged(object sender, System.EventArgs e)
		{
			this.DoControlSensitivity();
		}

		#endregion

		#region Component Designer generated code

		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Places the seven boxes in a seven-row, two-column table whose first column is a fixed 21
		/// pixels. Only the access granted box sits in the second column, indented beneath the
		/// reader message box, while the others span both columns.
		/// </summary>
		private void InitializeComponent()
		{
			this.pacsEventsGroupBox = new System.Windows.Forms.GroupBox();
			this.pacsEventsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
			this.sendCredentialActivatedEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendCredentialRevokedEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendCredentialValidationErrorEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendAccessGrantedMessageEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendReaderMessageEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendCardValidationEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.sendCardValidationFailedEventsCheckBox = new System.Windows.Forms.CheckBox();
			this.pacsEventsGroupBox.SuspendLayout();
			this.pacsEventsTableLayoutPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// pacsEventsGroupBox
			// 
			this.pacsEventsGroupBox.AutoSize = true;
			this.pacsEventsGroupBox.Controls.Add(this.pacsEventsTableLayoutPanel);
			this.pacsEventsGroupBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pacsEventsGroupBox.Location = new System.Drawing.Point(3, 3);
			this.pacsEventsGroupBox.Margin = new System.Windows.Forms.Padding(0);
			this.pacsEventsGroupBox.Name = "pacsEventsGroupBox";
			this.pacsEventsGroupBox.Padding = new System.Windows.Forms.Padding(30, 3, 30, 12);
			this.pacsEventsGroupBox.Size = new System.Drawing.Size(394, 217);
			this.pacsEventsGroupBox.TabIndex = 0;
			this.pacsEventsGroupBox.TabStop = false;
			this.pacsEventsGroupBox.Text = "Events";
			// 
			// pacsEventsTableLayoutPanel
			// 
			this.pacsEventsTableLayoutPanel.AutoSize = true;
			this.pacsEventsTableLayoutPanel.ColumnCount = 2;
			this.pacsEventsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 21F));
			this.pacsEventsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendCredentialActivatedEventsCheckBox, 0, 6);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendCredentialRevokedEventsCheckBox, 0, 5);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendCredentialValidationErrorEventsCheckBox, 0, 4);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendAccessGrantedMessageEventsCheckBox, 1, 3);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendReaderMessageEventsCheckBox, 0, 2);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendCardValidationEventsCheckBox, 0, 0);
			this.pacsEventsTableLayoutPanel.Controls.Add(this.sendCardValidationFailedEventsCheckBox, 0, 1);
			this.pacsEventsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pacsEventsTableLayoutPanel.Location = new System.Drawing.Point(30, 16);
			this.pacsEventsTableLayoutPanel.Name = "pacsEventsTableLayoutPanel";
			this.pacsEventsTableLayoutPanel.RowCount = 7;
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.pacsEventsTableLayoutPanel.Size = new System.Drawing.Size(334, 189);
			this.pacsEventsTableLayoutPanel.TabIndex = 2;
			// 
			// sendCredentialActivatedEventsCheckBox
			// 
			this.sendCredentialActivatedEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendCredentialActivatedEventsCheckBox, 2);
			this.sendCredentialActivatedEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendCredentialActivatedEventsCheckBox.Location = new System.Drawing.Point(3, 165);
			this.sendCredentialActivatedEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendCredentialActivatedEventsCheckBox.Name = "sendCredentialActivatedEventsCheckBox";
			this.sendCredentialActivatedEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendCredentialActivatedEventsCheckBox.TabIndex = 6;
			this.sendCredentialActivatedEventsCheckBox.Text = "Send credential activated events";
			this.sendCredentialActivatedEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendCredentialActivatedEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendCredentialActivatedEventsCheckBox_CheckedChanged);
			// 
			// sendCredentialRevokedEventsCheckBox
			// 
			this.sendCredentialRevokedEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendCredentialRevokedEventsCheckBox, 2);
			this.sendCredentialRevokedEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendCredentialRevokedEventsCheckBox.Location = new System.Drawing.Point(3, 138);
			this.sendCredentialRevokedEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendCredentialRevokedEventsCheckBox.Name = "sendCredentialRevokedEventsCheckBox";
			this.sendCredentialRevokedEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendCredentialRevokedEventsCheckBox.TabIndex = 4;
			this.sendCredentialRevokedEventsCheckBox.Text = "Send credential revoked events";
			this.sendCredentialRevokedEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendCredentialRevokedEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendCredentialRevokedEventsCheckBox_CheckedChanged);
			// 
			// sendCredentialValidationErrorEventsCheckBox
			// 
			this.sendCredentialValidationErrorEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendCredentialValidationErrorEventsCheckBox, 2);
			this.sendCredentialValidationErrorEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendCredentialValidationErrorEventsCheckBox.Location = new System.Drawing.Point(3, 111);
			this.sendCredentialValidationErrorEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendCredentialValidationErrorEventsCheckBox.Name = "sendCredentialValidationErrorEventsCheckBox";
			this.sendCredentialValidationErrorEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendCredentialValidationErrorEventsCheckBox.TabIndex = 4;
			this.sendCredentialValidationErrorEventsCheckBox.Text = "Send credential validation error events";
			this.sendCredentialValidationErrorEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendCredentialValidationErrorEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendCredentialValidationErrorEventsCheckBox_CheckedChanged);
			// 
			// sendAccessGrantedMessageEventsCheckBox
			// 
			this.sendAccessGrantedMessageEventsCheckBox.AutoSize = true;
			this.sendAccessGrantedMessageEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendAccessGrantedMessageEventsCheckBox.Location = new System.Drawing.Point(24, 84);
			this.sendAccessGrantedMessageEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendAccessGrantedMessageEventsCheckBox.Name = "sendAccessGrantedMessageEventsCheckBox";
			this.sendAccessGrantedMessageEventsCheckBox.Size = new System.Drawing.Size(307, 21);
			this.sendAccessGrantedMessageEventsCheckBox.TabIndex = 3;
			this.sendAccessGrantedMessageEventsCheckBox.Text = "Send access granted message events";
			this.sendAccessGrantedMessageEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendAccessGrantedMessageEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendAccessGrantedMessageEventsCheckBox_CheckedChanged);
			// 
			// sendReaderMessageEventsCheckBox
			// 
			this.sendReaderMessageEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendReaderMessageEventsCheckBox, 2);
			this.sendReaderMessageEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendReaderMessageEventsCheckBox.Location = new System.Drawing.Point(3, 57);
			this.sendReaderMessageEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendReaderMessageEventsCheckBox.Name = "sendReaderMessageEventsCheckBox";
			this.sendReaderMessageEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendReaderMessageEventsCheckBox.TabIndex = 2;
			this.sendReaderMessageEventsCheckBox.Text = "Send reader message events";
			this.sendReaderMessageEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendReaderMessageEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendCardValidationFailedEventsCheckBox_CheckedChanged);
			// 
			// sendCardValidationEventsCheckBox
			// 
			this.sendCardValidationEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendCardValidationEventsCheckBox, 2);
			this.sendCardValidationEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendCardValidationEventsCheckBox.Location = new System.Drawing.Point(3, 3);
			this.sendCardValidationEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendCardValidationEventsCheckBox.Name = "sendCardValidationEventsCheckBox";
			this.sendCardValidationEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendCardValidationEventsCheckBox.TabIndex = 0;
			this.sendCardValidationEventsCheckBox.Text = "Send card validation events";
			this.sendCardValidationEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendCardValidationEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendCardValidationEventsCheckBox_CheckedChanged);
			// 
			// sendCardValidationFailedEventsCheckBox
			// 
			this.sendCardValidationFailedEventsCheckBox.AutoSize = true;
			this.pacsEventsTableLayoutPanel.SetColumnSpan(this.sendCardValidationFailedEventsCheckBox, 2);
			this.sendCardValidationFailedEventsCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.sendCardValidationFailedEventsCheckBox.Location = new System.Drawing.Point(3, 30);
			this.sendCardValidationFailedEventsCheckBox.MinimumSize = new System.Drawing.Size(0, 21);
			this.sendCardValidationFailedEventsCheckBox.Name = "sendCardValidationFailedEventsCheckBox";
			this.sendCardValidationFailedEventsCheckBox.Size = new System.Drawing.Size(328, 21);
			this.sendCardValidationFailedEventsCheckBox.TabIndex = 1;
			this.sendCardValidationFailedEventsCheckBox.Text = "Send card validation failed events";
			this.sendCardValidationFailedEventsCheckBox.UseVisualStyleBackColor = true;
			this.sendCardValidationFailedEventsCheckBox.CheckedChanged += new System.EventHandler(this.sendFailedValidationEventCheckBox_CheckedChanged);
			// 
			// PacsEventsConfig
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.Controls.Add(this.pacsEventsGroupBox);
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "PacsEventsConfig";
			this.Padding = new System.Windows.Forms.Padding(3);
			this.Size = new System.Drawing.Size(400, 223);
			this.pacsEventsGroupBox.ResumeLayout(false);
			this.pacsEventsGroupBox.PerformLayout();
			this.pacsEventsTableLayoutPanel.ResumeLayout(false);
			this.pacsEventsTableLayoutPanel.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion
	}
}
