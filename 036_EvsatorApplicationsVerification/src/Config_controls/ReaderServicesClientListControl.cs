/*
 * Edits the Reader Services settings: which APIs are on and their ports, TLS key options, and a
 * list of client entries shown in a list view. The public properties read and write the checkboxes
 * and text boxes directly, so the control keeps no copy of its settings. ApplicationFramework
 * should be set before Load and before ReaderServicesClients is assigned, because the PACS column
 * choice, the license counts and the profile and connector names all come from it. Every change
 * handler ends in DoControlSensitivity, which rebuilds enabled and visible state from the current
 * controls. Each list item keeps its client object in Tag, and the ReaderServicesClients getter
 * collects those back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls
{
	public partial class ReaderServicesClientListControl : UserControl
	{
		/// <summary>
		/// Used to run ResizeColumns on the UI thread through Invoke when it is called from another
		/// thread.
		/// </summary>
		private delegate void ResizeColumnsDelegate();

		public ReaderServicesClientListControl()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Recomputes all derived UI state from the current controls and license counts, so calling
		/// it any number of times gives the same result. Add stays enabled only while allocated
		/// &lt; licensed: for example, 3 list entries plus 2 enabled panel readers makes 5
		/// allocated, so with 5 licenses Add is disabled. Modify needs exactly one selection
		/// because modifyButton_Click reads SelectedItems[0]. Remove needs at least one.
		/// </summary>
		internal void DoControlSensitivity()
		{
			addButton.Enabled = ReaderServicesReaderLicensesAllocated < ReaderServicesReaderLicenses;
			modifyButton.Enabled = rsClientsListView.SelectedIndices.Count == 1;
			removeButton.Enabled = rsClientsListView.SelectedIndices.Count >= 1;

			rsClientLicensesLabel.Text = String.Format("{0} / {1} Reader Services reader licenses", ReaderServicesReaderLicensesAllocated, ReaderServicesReaderLicenses);

			// Only the Binary and XML-RPC APIs show this option; the two PAM API checkboxes have
			// no effect on it.
			alwaysValidateCredentialsCheckBox.Visible = binaryApiEnabledCheckBox.Checked || xmlRpcApiEnabledCheckBox.Checked;

			binaryApiPortLabel.Enabled = binaryApiEnabledCheckBox.Checked;
			binaryApiPortTextBox.Enabled = binaryApiEnabledCheckBox.Checked;
			javelinApiPortLabel.Enabled = javelinApiEnabledCheckBox.Checked;
			javelinApiPortTextBox.Enabled = javelinApiEnabledCheckBox.Checked;
			pamApiPortLabel.Enabled = pamApiEnabledCheckBox.Checked;
			pamApiPortTextBox.Enabled = pamApiEnabledCheckBox.Checked;
			tlsMutualAuthenticationEnabledCheckBox.Enabled = tlsEnabledCheckBox.Checked;
			xmlRpcApiPortLabel.Enabled = xmlRpcApiEnabledCheckBox.Checked;
			xmlRpcApiPortTextBox.Enabled = xmlRpcApiEnabledCheckBox.Checked;

			// The whole TLS group depends on the Binary, PAM 5 (javelin) or XML-RPC API being on.
			// PAM 4 alone leaves it disabled, and a disabled group also disables its children
			// whatever the lines below set.
			tlsParametersGroupBox.Enabled = binaryApiEnabledCheckBox.Checked || javelinApiEnabledCheckBox.Checked || xmlRpcApiEnabledCheckBox.Checked;

			tlsKeyLabel.Enabled = tlsEnabledCheckBox.Checked;
			tlsKeyTextBox.Enabled = tlsEnabledCheckBox.Checked;
			tlsKeyPasswordLabel.Enabled = tlsEnabledCheckBox.Checked;
			tlsKeyPasswordTextBox.Enabled = tlsEnabledCheckBox.Checked;
			browseButton.Enabled = tlsEnabledCheckBox.Checked;
			generateButton.Enabled = tlsEnabledCheckBox.Checked;
		}

		/// <summary>
		/// Returns 0 when the framework or license controller is missing. Allocated is never
		/// negative, so Add is then always disabled.
		/// </summary>
		internal int ReaderServicesReaderLicenses
		{
			get { return ApplicationFramework?.SdkLicenseController == null ? 0 : ApplicationFramework.SdkLicenseController.LicensedClients; }
		}

		/// <summary>
		/// Counts the list entries plus the enabled readers on every panel whose type is not
		/// EmbeddedAuthentication. Example: 2 list items, a normal panel with 3 readers of which 2
		/// are enabled, and an EmbeddedAuthentication panel with 4 enabled readers gives 2 + 2 = 4.
		/// With no framework, configuration or panels, only the list count is returned.
		/// </summary>
		internal int ReaderServicesReaderLicensesAllocated
		{
			get
			{
				var licensesAllocated = rsClientsListView.Items.Count;

				if (((ApplicationFramework == null) || (ApplicationFramework.Configuration == null)) || (ApplicationFramework.Configuration.JavelinConfiguration == null))
				{
					return licensesAllocated;
				}
				if (ApplicationFramework.Configuration.JavelinConfiguration.Panels == null)
				{
					return licensesAllocated;
				}

				foreach (var panel in ApplicationFramework.Configuration.JavelinConfiguration.Panels)
				{
					if (panel.Type != PanelType.EmbeddedAuthentication)
					{
						licensesAllocated += panel.Readers.Count(e => e.Enabled);
					}
				}

				return licensesAllocated;
			}
		}

		/// <summary>
		/// Gives the Description column whatever width the other columns leave, with a floor of 80.
		/// Example: a client width of 562 gives 530 after subtracting 32. With only the IP, profile
		/// and passage columns at 65, 120 and 60, that leaves 285. It is skipped in the designer,
		/// before the handle exists, or while the top-level form lacks focus.
		/// </summary>
		void ResizeColumns()
		{
			if (DesignMode)
			{
				return;
			}
			if (!IsHandleCreated)
			{
				return;
			}
			var form = TopLevelControl as Form;
			if ((form != null) && (!form.ContainsFocus))
			{
				return;
			}

			if (InvokeRequired)
			{
				Invoke(new ResizeColumnsDelegate(ResizeColumns));
				return;
			}

			var temp = rsClientsListView.ClientRectangle.Width - 32;

			foreach (ColumnHeader header in rsClientsListView.Columns)
			{
				if (header != rsClientsListViewDescriptionColumnHeader)
				{
					temp -= header.Width;
				}
			}

			rsClientsListViewDescriptionColumnHeader.Width = Math.Max(temp, 80);
		}

		#region Public properties
		/// <summary>
		/// Browsable(false) and Hidden keep these runtime-only properties out of the designer's
		/// property grid and out of generated designer code. This property maps to the always
		/// validate credentials checkbox.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool AlwaysCheckBlacklists
		{
			get { return alwaysValidateCredentialsCheckBox.Checked; }
			set { alwaysValidateCredentialsCheckBox.Checked = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IApplicationFramework ApplicationFramework { get; set; }

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool BinaryApiEnabled
		{
			get { return binaryApiEnabledCheckBox.Checked; }
			set { binaryApiEnabledCheckBox.Checked = value; }
		}

		/// <summary>
		/// Text that does not parse as a ushort returns 11000. That covers empty text and values
		/// above 65535 such as "70000". The designer's initial text "0" parses, so it returns 0,
		/// not the default.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int BinaryApiPort
		{
			get
			{
				ushort value;
				return ushort.TryParse(binaryApiPortTextBox.Text, out value) ? value : 11000;
			}
			set { binaryApiPortTextBox.Text = Convert.ToString(value); }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool JavelinApiEnabled
		{
			get { return javelinApiEnabledCheckBox.Checked; }
			set { javelinApiEnabledCheckBox.Checked = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int JavelinApiPort
		{
			get
			{
				ushort value;
				return ushort.TryParse(javelinApiPortTextBox.Text, out value) ? value : 10200;
			}
			set { javelinApiPortTextBox.Text = Convert.ToString(value); }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool PamApiEnabled
		{
			get { return pamApiEnabledCheckBox.Checked; }
			set { pamApiEnabledCheckBox.Checked = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int PamApiPort
		{
			get
			{
				ushort value;
				return ushort.TryParse(pamApiPortTextBox.Text, out value) ? value : 4242;
			}
			set { pamApiPortTextBox.Text = Convert.ToString(value); }
		}

		/// <summary>
		/// The getter returns only items whose Tag is an ISdkClient, in list order. The list sorts
		/// ascending by item text, which is the description.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IList<ISdkClient> ReaderServicesClients
		{
			get
			{
				var results = new List<ISdkClient>();
				foreach (var item in rsClientsListView.Items)
				{
					var listViewItem = item as ListViewItem;
					if (listViewItem == null)
					{
						continue;
					}
					var result = listViewItem.Tag as ISdkClient;
					if (result == null)
					{
						continue;
					}

					results.Add(result);
				}

				return results;
			}
			set
			{
				// Clearing happens before the null check, so assigning null leaves an empty list.
				// The finally block makes sure EndUpdate runs and the list redraws even on that
				// early return or an exception.
				rsClientsListView.BeginUpdate();
				
				rsClientsListView.Items.Clear();

				try
				{
					if (value == null)
					{
						return;
					}

					foreach (var readerServicesClient in value)
					{
						var assuranceProfile = String.Empty;
						if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.AssuranceProfiles != null))
						{
							// FirstOrDefault gives null, not an empty string, when no profile ID
							// matches; the same holds for the connector lookup below.
							assuranceProfile = ApplicationFramework.Configuration.AssuranceProfiles.Where(e => e.ID == readerServicesClient.AssuranceProfile).Select(e => e.Name).FirstOrDefault();
						}
						var pacsConnector = String.Empty;
						if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.PACSPlugins != null))
						{
							pacsConnector = ApplicationFramework.Configuration.PACSPlugins.Where(e => e.GUID == readerServicesClient.PACS).Select(e => e.Description).FirstOrDefault();
						}

						var listViewItem = new ListViewItem(readerServicesClient.Description);
						listViewItem.SubItems.Add(readerServicesClient.IPAddress);
						// Adds the connector sub-item only while the PACS column is still
						// attached. Load removes that column in single-PACS mode, so items set
						// before Load keep the extra sub-item.
						if (rsClientsListViewPacsConnectorColumnHeader.ListView == rsClientsListView)
						{
							listViewItem.SubItems.Add(pacsConnector);
						}
						listViewItem.SubItems.Add(assuranceProfile);
						listViewItem.SubItems.Add(readerServicesClient.PassageEnabled ? "Yes" : "No");
						// Each Tag holds a new SdkClient built from the given client, not the
						// object passed in.
						listViewItem.Tag = new SdkClient(readerServicesClient);

						rsClientsListView.Items.Add(listViewItem);
					}
				}
				finally
				{
					rsClientsListView.EndUpdate();
				}
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool TlsEnabled
		{
			get { return tlsEnabledCheckBox.Checked; }
			set
			{
			    tlsEnabledCheckBox.Checked = value;
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string TlsKeyFileName
		{
			get { return tlsKeyTextBox.Text; }
			set { tlsKeyTextBox.Text = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string TlsKeyFilePassword
		{
			get { return tlsKeyPasswordTextBox.Text; }
			set { tlsKeyPasswordTextBox.Text = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool TlsMutualAuthenticationEnabled
		{
			get { return tlsMutualAuthenticationEnabledCheckBox.Checked; }
			set { tlsMutualAuthenticationEnabledCheckBox.Checked = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool XmlRpcApiEnabled
		{
			get { return xmlRpcApiEnabledCheckBox.Checked; }
			set { xmlRpcApiEnabledCheckBox.Checked = value; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int XmlRpcApiPort
		{
			get
			{
				ushort value;
				return ushort.TryParse(xmlRpcApiPortTextBox.Text, out value) ? value : 8989;
			}
			set { xmlRpcApiPortTextBox.Text = Convert.ToString(value); }
		}
		#endregion

		#region Event handlers
		/// <summary>
		/// The PACS column is removed only when the controller exists and reports single-PACS; a
		/// missing framework or controller keeps it. ResizeEnd is hooked only if the control
		/// already sits on a Form. Both following calls end in DoControlSensitivity.
		/// </summary>
		private void ReaderServicesClientsControl_Load(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			if ((ApplicationFramework != null) && (ApplicationFramework.PACSController != null) && (!ApplicationFramework.PACSController.IsMultiPACS))
			{
				rsClientsListView.Columns.Remove(rsClientsListViewPacsConnectorColumnHeader);
			}

			var form = TopLevelControl as Form;
			if (form != null)
			{
				form.ResizeEnd += (o, args) => ResizeColumns();
			}

			ResizeColumns();
			rsClientsListView_SelectedIndexChanged(sender, EventArgs.Empty);

			DoControlSensitivity();
		}

		/// <summary>
		/// The dialog edits a fresh SdkClient; on any result other than OK the form is disposed and
		/// nothing changes. On OK the item is built with sub-items in the same order as the
		/// ReaderServicesClients setter. Here the PACS sub-item depends on IsMultiPACS directly,
		/// not on the column being attached, and Tag holds the dialog's object itself.
		/// </summary>
		private void addButton_Click(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}
			var form = new ReaderServicesClientForm(ApplicationFramework) { ReaderServicesClient = new SdkClient() };
			if (form.ShowDialog(this) != DialogResult.OK)
			{
				form.Dispose();
				return;
			}
			var readerServicesClient = form.ReaderServicesClient;
			form.Dispose();

			var item = new ListViewItem(readerServicesClient.Description);
			var assuranceProfile = String.Empty;
			if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.AssuranceProfiles != null))
			{
				assuranceProfile = ApplicationFramework.Configuration.AssuranceProfiles.Where(f => f.ID == readerServicesClient.AssuranceProfile).Select(x => x.Name).FirstOrDefault();
			}
			var pacsConnector = String.Empty;
			if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.PACSPlugins != null))
			{
				pacsConnector = ApplicationFramework.Configuration.PACSPlugins.Where(y => y.GUID == readerServicesClient.PACS).Select(@as => @as.Description).FirstOrDefault();
			}
			item.Selected = true;
			item.SubItems.Clear();
			item.SubItems.Add(readerServicesClient.IPAddress);
			if ((ApplicationFramework != null) && (ApplicationFramework.PACSController != null) && (ApplicationFramework.PACSController.IsMultiPACS))
			{
				item.SubItems.Add(pacsConnector);
			}
			item.SubItems.Add(assuranceProfile);
			item.SubItems.Add(readerServicesClient.PassageEnabled ? "Yes" : "No");
			item.Tag = readerServicesClient;
			item.Text = readerServicesClient.Description;

			rsClientsListView.Items.Add(item);

			DoControlSensitivity();
		}

		/// <summary>
		/// Like the other change handlers below, this stores nothing; the properties read the
		/// controls directly, so only the derived UI state needs refreshing.
		/// </summary>
		private void alwaysValidateCredentialsCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void binaryApiEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		/// <summary>
		/// Drops any key that is neither a digit nor a control character, so Backspace still works.
		/// Typed values can still exceed 65535, which the port getter maps to its default.
		/// </summary>
		private void binaryApiPortTextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			e.Handled = !Char.IsDigit(e.KeyChar) && !Char.IsControl(e.KeyChar);
		}

		private void binaryApiPortTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		/// <summary>
		/// The current path is preselected only if that file exists. A "certs" folder under the
		/// application directory is created if missing and used as the start folder.
		/// </summary>
		private void browseButton_Click(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			var filename = File.Exists(tlsKeyTextBox.Text) ? tlsKeyTextBox.Text : String.Empty;
			var initialDirectory = Path.Combine(AppFramework.ApplicationDirectory, "certs");
			if (!Directory.Exists(initialDirectory))
			{
				Directory.CreateDirectory(initialDirectory);
			}

			var openFileDialog = new OpenFileDialog
			{
				FileName = filename,
				Filter = "Key pair bundle (*.pfx,*.p12)|*.pfx;*.p12|Certificate|*.cer;*.crt",
				InitialDirectory = initialDirectory,
			};
			if (openFileDialog.ShowDialog() != DialogResult.OK)
			{
				return;
			}

			// FilterIndex is 1-based, so 2 means the certificate filter. A certificate such as
			// server.crt needs server.key in the same folder; otherwise a message is shown and the
			// key path is left unchanged.
			if ((openFileDialog.FilterIndex == 2) && (!File.Exists(Path.ChangeExtension(openFileDialog.FileName, "key"))))
			{
				WindowUtils.ShowInfoMessage("Missing key", "When choosing a certificate, the corresponding private key must exist in the same directory and have the same base file name with a .key file extension.");
				return;
			}

			tlsKeyTextBox.Text = openFileDialog.FileName;
		}

		/// <summary>
		/// The dialog result is not checked. An empty KeyFile is taken to mean nothing was
		/// generated, leaving both fields unchanged; otherwise the key path and password are filled
		/// in.
		/// </summary>
		private void generateButton_Click(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			var form = new GenerateKeyForm();
			form.ShowDialog();

			if (string.IsNullOrEmpty(form.KeyFile))
			{
				form.Dispose();
				return;
			}

			tlsKeyTextBox.Text = form.KeyFile;
			tlsKeyPasswordTextBox.Text = form.KeyPassword;
			form.Dispose();
		}

		private void javelinApiEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void javelinApiPortTextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			e.Handled = !Char.IsDigit(e.KeyChar) && !Char.IsControl(e.KeyChar);
		}

		private void javelinApiPortTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		/// <summary>
		/// Relies on exactly one selected item, which DoControlSensitivity and
		/// rsClientsListView_ItemActivate both enforce. The item's Tag client is handed to the
		/// dialog, and on OK the row is rebuilt from the dialog's result in the same column order
		/// as addButton_Click.
		/// </summary>
		private void modifyButton_Click(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}
			var item = rsClientsListView.SelectedItems[0];

			var form = new ReaderServicesClientForm(ApplicationFramework) {ReaderServicesClient = (ISdkClient) item.Tag};
			if (form.ShowDialog(this) != DialogResult.OK)
			{
				form.Dispose();
				return;
			}
			var readerServicesClient = form.ReaderServicesClient;
			form.Dispose();

			var assuranceProfile = string.Empty;
			if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.AssuranceProfiles != null))
			{
				assuranceProfile = ApplicationFramework.Configuration.AssuranceProfiles.Where(f => f.ID == readerServicesClient.AssuranceProfile).Select(x => x.Name).FirstOrDefault();
			}
			var pacsConnector = String.Empty;
			if ((ApplicationFramework != null) && (ApplicationFramework.Configuration != null) && (ApplicationFramework.Configuration.PACSPlugins != null))
			{
				pacsConnector = ApplicationFramework.Configuration.PACSPlugins.Where(y => y.GUID == readerServicesClient.PACS).Select(@as => @as.Description).FirstOrDefault();
			}
			item.Selected = true;
			item.SubItems.Clear();
			item.SubItems.Add(readerServicesClient.IPAddress);
			if ((ApplicationFramework != null) && (ApplicationFramework.PACSController != null) && (ApplicationFramework.PACSController.IsMultiPACS))
			{
				item.SubItems.Add(pacsConnector);
			}
			item.SubItems.Add(assuranceProfile);
			item.SubItems.Add(readerServicesClient.PassageEnabled ? "Yes" : "No");
			item.Tag = readerServicesClient;
			item.Text = readerServicesClient.Description;

			DoControlSensitivity();
		}

		private void pamApiEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void pamApiPortTextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			e.Handled = !Char.IsDigit(e.KeyChar) && !Char.IsControl(e.KeyChar);
		}

		private void pamApiPortTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		/// <summary>
		/// Removing entries lowers the allocated license count, so DoControlSensitivity may
		/// re-enable Add.
		/// </summary>
		private void removeButton_Click(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}
			foreach (var item in rsClientsListView.SelectedItems)
			{
				var listViewItem = (ListViewItem) item;
				listViewItem.Remove();
			}

			DoControlSensitivity();
		}

		/// <summary>
		/// Activating an item (for example by double-click) opens the Modify dialog only when
		/// exactly one item is selected.
		/// </summary>
		private void rsClientsListView_ItemActivate(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}
			if (rsClientsListView.SelectedIndices.Count == 1)
			{
				modifyButton_Click(modifyButton, EventArgs.Empty);
			}
		}

		private void rsClientsListView_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void tlsEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void tlsKeyPasswordTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void tlsKeyTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void tlsMutualAuthenticationEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void xmlRpcApiEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}

		private void xmlRpcApiPortTextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			e.Handled = !Char.IsDigit(e.KeyChar) && !Char.IsControl(e.KeyChar);
		}

		private void xmlRpcApiPortTextBox_TextChanged(object sender, EventArgs e)
		{
			if (DesignMode)
			{
				return;
			}

			DoControlSensitivity();
		}
		#endregion
	}
}
