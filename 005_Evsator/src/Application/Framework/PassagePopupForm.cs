/*
 * Lets the user pick one door or gate converter from a list that always begins with a "No Door /
 * Gate Selected" entry. A caller fills the list through WiegandConverters, may preselect one
 * through WiegandConverter, shows the dialog, then reads WiegandConverter back. Each item keeps
 * its converter in Tag, and the default entry's Tag is null.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using Evsator.Application.Framework.DoorControl;


namespace Evsator.Application.Framework
{
	/// <summary>
	/// Dialog for choosing the door or gate that receives the Wiegand message.
	/// </summary>
	public class  PassagePopupForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.TextBox textBoxInstructions;
		private System.Windows.Forms.ListView listView;
		private System.Windows.Forms.Button buttonOk;
		private System.Windows.Forms.ColumnHeader columnHeaderDoorOrGate;
		private System.Windows.Forms.HelpProvider helpProvider;

		/// <summary>
		/// Two-click activation of an item closes the modal dialog with OK, just as the OK button
		/// does.
		/// </summary>
		private void listView_ItemActivate(object sender, System.EventArgs e)
		{
			// Appear to be no way to do this declaratively
			DialogResult = DialogResult.OK;
		}

		public IList<IWiegandConverter> WiegandConverters
		{
			get
			{
				{
					IList<IWiegandConverter> ary = new List<IWiegandConverter>();

					// The default entry holds no converter in Tag, so it is left out of the
					// returned list.
					foreach (ListViewItem item in listView.Items)
					{
						IWiegandConverter wiegandConverter = item.Tag as IWiegandConverter;

						if (wiegandConverter != null)
							ary.Add(wiegandConverter);
					}

					return ary;
				}
			}
			set
			{
				listView.Items.Clear();

				// Always add the default no-passage selection

				var defaultItem = new ListViewItem();
				defaultItem.Text = "No Door / Gate Selected";
				defaultItem.Tag = null;
				listView.Items.Add(defaultItem);

				if (value != null)
				{
					foreach (IWiegandConverter wiegandConverter in value)
					{
						ListViewItem item = new ListViewItem();

						item.Text = wiegandConverter.Description;
						item.Tag = wiegandConverter;
						listView.Items.Add(item);

						// Converters flagged Selected start highlighted; if none is, the default
						// entry is highlighted below.
						if (wiegandConverter.Selected)
							item.Selected = true;
					}
				}

				// Make sure there's a selection

				if (listView.SelectedIndices.Count == 0)
					defaultItem.Selected = true;
			}
		}

		public IWiegandConverter WiegandConverter
		{
			get
			{
				// Gives -1 unless exactly one in-range item is selected, so no selection and the
				// default entry both return null.
				int index = listView.SelectedIndices.Count == 1 && listView.SelectedIndices[0] >= 0 && listView.SelectedIndices[0] < listView.Items.Count ? listView.SelectedIndices[0] : -1;

				if (index == -1)
					return null;

				return listView.Items[index].Tag as IWiegandConverter;
			}
			set
			{
				foreach (ListViewItem item in listView.Items)
					item.Selected = false;

				// Matching compares Description with item text, so a null value leaves nothing
				// selected.
				foreach (ListViewItem item in listView.Items)
					if (value != null && value.Description == item.Text)
						item.Selected = true;
			}
		}

		public PassagePopupForm()
		{
			// Required for Windows Form Designer support
			InitializeComponent();

			helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
		}

	

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Items sort ascending by text, only one can be selected, and OK is the accept button
		/// returning DialogResult.OK.
		/// </summary>
		private void InitializeComponent()
		{
			this.textBoxInstructions = new System.Windows.Forms.TextBox();
			this.listView = new System.Windows.Forms.ListView();
			this.columnHeaderDoorOrGate = new System.Windows.Forms.ColumnHeader();
			this.buttonOk = new System.Windows.Forms.Button();
			this.helpProvider = new System.Windows.Forms.HelpProvider();
			this.SuspendLayout();
			// 
			// textBoxInstructions
			// 
			this.textBoxInstructions.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.textBoxInstructions.BackColor = System.Drawing.SystemColors.Control;
			this.textBoxInstructions.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.textBoxInstructions.Location = new System.Drawing.Point(12, 12);
			this.textBoxInstructions.Multiline = true;
			this.textBoxInstructions.Name = "textBoxInstructions";
			this.textBoxInstructions.ReadOnly = true;
			this.textBoxInstructions.Size = new System.Drawing.Size(290, 39);
			this.textBoxInstructions.TabIndex = 0;
			this.textBoxInstructions.Text = "Please choose a door or gate from the following list.  The selected door or gate" +
				" will be sent a Wiegand protocol message for this card transaction.";
			// 
			// listView
			// 
			this.listView.Activation = System.Windows.Forms.ItemActivation.TwoClick;
			this.listView.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
						| System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.listView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.columnHeaderDoorOrGate});
			this.listView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
			this.listView.Location = new System.Drawing.Point(12, 57);
			this.listView.MultiSelect = false;
			this.listView.Name = "listView";
			this.listView.Size = new System.Drawing.Size(290, 199);
			this.listView.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView.TabIndex = 1;
			this.listView.UseCompatibleStateImageBehavior = false;
			this.listView.View = System.Windows.Forms.View.Details;
			this.listView.ItemActivate += new System.EventHandler(this.listView_ItemActivate);
			// 
			// columnHeaderDoorOrGate
			// 
			this.columnHeaderDoorOrGate.Text = "Door or Gate";
			this.columnHeaderDoorOrGate.Width = 280;
			// 
			// buttonOk
			// 
			this.buttonOk.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.buttonOk.Location = new System.Drawing.Point(120, 262);
			this.buttonOk.Name = "buttonOk";
			this.buttonOk.Size = new System.Drawing.Size(75, 23);
			this.buttonOk.TabIndex = 2;
			this.buttonOk.Text = "OK";
			this.buttonOk.UseVisualStyleBackColor = true;
			// 
			// PassagePopupForm
			// 
			this.AcceptButton = this.buttonOk;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(314, 292);
			this.ControlBox = false;
			this.Controls.Add(this.buttonOk);
			this.Controls.Add(this.listView);
			this.Controls.Add(this.textBoxInstructions);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.helpProvider.SetHelpKeyword(this, "Door-Gate-Selection-Form.html");
			this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "PassagePopupForm";
			this.helpProvider.SetShowHelp(this, true);
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Door / Gate Selection";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
