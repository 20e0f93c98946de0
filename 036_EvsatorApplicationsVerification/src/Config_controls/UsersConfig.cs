using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections.ObjectModel;

using Evsator.Application.Framework;
using Evsator.Application.Framework.Csv;
using Evsator.Applications.Verification.Properties;

namespace Evsator.Applications.Verification.Config_controls
{
	public partial class UsersConfig : UserControl
	{
		private readonly ListViewColumnSorter columnSorter = new ListViewColumnSorter();
		
		private const string IsWindowsAccountRegex = @"^([a-zA-z][a-zA-z0-9\-.]+|\.)\\([a-zA-z0-9\-.\x20]+)$";
		
		private string currentUserId;

		private bool hideApplicationOptions;

		private IUser user;

		public UsersConfig()
		{
			InitializeComponent();

			// We use this for sorting our listview when the column is clicked
			listViewUsers.ListViewItemSorter = columnSorter;

			// Always initialize to prevent unnecessary overhead in checks
			SetUser(new User());
			DoControlSensitivity();
		}

		[Browsable(false)]
		[DefaultValue(null)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string CurrentUserId {
			get { return currentUserId; }
			set { currentUserId = value; }
		}

		public void ExportUsers()
		{
			var saveFileDialog = new SaveFileDialog();
			saveFileDialog.Filter = "CSV Files (*.csv)|*.csv";
			DialogResult dialogResult = saveFileDialog.ShowDialog();
			if( dialogResult == DialogResult.OK ) {
				try {
					int i = 0;
					// Figure out how many fingerprints to output for us
					foreach( ListViewItem listViewItem in listViewUsers.Items ) {
						IUser theUser = (IUser)listViewItem.Tag;
						if( theUser.Fingerprints != null ) {
							i = Math.Max(i, theUser.Fingerprints.Count);
						}
					}
					using( FileStream fileStream = new FileStream(saveFileDialog.FileName, FileMode.Create) ) {
						using( StreamWriter streamWriter = new StreamWriter(fileStream) ) {
							streamWriter.Write("UserId,Name,Description,Password,Role,SSO,Workstation,Mobile");
							for( int j = 1; j <= i; j++ ) {
								streamWriter.Write(",Finger" + j);
							}
							streamWriter.WriteLine();
							foreach( ListViewItem listViewItem in listViewUsers.Items ) {
								IUser theUser = (IUser)listViewItem.Tag;
								streamWriter.Write("\"{0}\",\"{1}\",\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"{6}\",\"{7}\"",
								                       (theUser.UserId??"").Trim().Replace("\"","\"\""),
								                       (theUser.Name??"").Trim().Replace("\"","\"\""),
								                       (theUser.Description??"").Trim().Replace("\"","\"\""),
								                       string.IsNullOrEmpty(theUser.Password) ? "" : Convert.ToBase64String(Encoding.UTF8.GetBytes(theUser.Password)),
								                       theUser.Role,
								                       theUser.IsSso,
								                       theUser.PIVCheck,
								                       theUser.OMNICheck);
								int written = 0;
								if( theUser.Fingerprints != null ) {
									foreach( byte[] fingerprint in theUser.Fingerprints ) {
										streamWriter.Write(",\"{0}\"", fingerprint != null ? Convert.ToBase64String(fingerprint) : "");
										written++;
									}
								}
								for( ; written < i; written++ ) {
									streamWriter.Write(",\"\"");
								}
								streamWriter.WriteLine();
							}
						}
					}
				} catch( Exception exception ) {
					MessageBox.Show(exception.Message, "Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
		}

		[Browsable(false)]
		[DefaultValue(null)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		private IUser CurrentUser {
			get 
			{
				foreach (ListViewItem listViewItem in listViewUsers.Items) {
					IUser theUser = (IUser)listViewItem.Tag;
					if (theUser != null && theUser.UserId == currentUserId) {
						return theUser;
					}
				}
				return null;
			}
		}

		public void ImportUsers()
		{
			var openFileDialog = new OpenFileDialog();
			openFileDialog.Filter = "CSV Files (*.csv)|*.csv";
			DialogResult dialogResult = openFileDialog.ShowDialog();
			if( dialogResult == DialogResult.OK ) {
				try {
					IDictionary<string, IUser> users = new Dictionary<string, IUser>();

					using( FileStream fileStream = new FileStream(openFileDialog.FileName, FileMode.Open) ) {
						using( StreamReader streamReader = new StreamReader(fileStream) ) {
							var csv = new SimpleCsvParser(streamReader);
							var header = csv.Read();
							// Null it we didn't have a header -- we need that information to do anything useful
							if( header == null ) {
								return;
							}

							string[] values;
							while( (values = csv.Read()) != null ) {
								IDictionary<string, string> record = new Dictionary<string, string>();
								for( int i = 0; i < header.Length && i < values.Length; i++ ) {
									record.Add(header[i], values[i]);
								}

								IUser theUser = new User();
								theUser.UserId = record["UserId"];
								theUser.Name = record["Name"];
								theUser.Description = record["Description"];
								// Attempt to determine if this is a Windows account
								theUser.IsSso = Regex.IsMatch(theUser.UserId, IsWindowsAccountRegex);
								try {
									// Only bother if we have something to base64 decode in the first place
									if( record.ContainsKey("Password") ) {
										byte[] passwordBytes = Convert.FromBase64String(record["Password"]);
										theUser.Password = Encoding.UTF8.GetString(passwordBytes, 0, passwordBytes.Length);
									}
								} catch( ArgumentNullException ) {
								} catch( FormatException ) {
								}

								try {
									if( record.ContainsKey("Role") ) {
										theUser.Role = (UserRole)Enum.Parse(typeof(UserRole), record["Role"], true);
									}
								} catch( ArgumentNullException ) {
								} catch( ArgumentException ) {
								}

								try {
									if( record.ContainsKey("Workstation") ) {
										theUser.PIVCheck = Boolean.Parse(record["Workstation"]);
									}
								} catch( ArgumentNullException ) {
								} catch( FormatException ) {
								}

								try {
									if( record.ContainsKey("Mobile") ) {
										theUser.OMNICheck = Boolean.Parse(record["Mobile"]);
									}
								} catch( ArgumentNullException ) {
								} catch( FormatException ) {
								}

								try {
									int i = 1;
									while( record.ContainsKey("Finger" + i) ) {
										// Only bother if we have something to base64 decode in the first place
										byte[] fingerprint = Convert.FromBase64String(record["Finger" + i]);
										if( fingerprint != null && fingerprint.Length > 0 ) {
											if( theUser.Fingerprints == null ) {
												theUser.Fingerprints = new Collection<byte[]>();
											}
											theUser.Fingerprints.Add(fingerprint);
										}
										i++;
									}
								} catch( ArgumentNullException ) {
								} catch( FormatException ) {
								}

								// Skip this user if he or she doesn't have an authentication mechanism for the application
								if( AppFramework.IsPacsService || record.Count < 6 || ((!AppFramework.IsOmniCheck || theUser.OMNICheck) && (AppFramework.IsOmniCheck || theUser.PIVCheck)) ) {
									users.Add(theUser.UserId, theUser);
								}
							}
						}
					}

					// Make sure the current user is always in the list of users we show on this tab
					if( CurrentUser != null && !users.ContainsKey(CurrentUser.UserId) ) {
						users.Add(CurrentUser.UserId, CurrentUser);
					}

					int count = 0;
					foreach( IUser theUser in users.Values ) {
						if( theUser.Role == UserRole.Administrator ) {
							count++;
						}
					}

					// We have to have at least one administrator
					if( count == 0 ) {
						MessageBox.Show("The import file you have selected does not contain records for any administrative users. You cannot import a file that does not contain at least one record for an administrative user.", "Import Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					} else {
						listViewUsers.Items.Clear();
						foreach( IUser theUser in users.Values ) {
							var item = new ListViewItem(new[] { theUser.UserId, theUser.Name, theUser.Role.ToString(), theUser.Fingerprints != null && theUser.Fingerprints.Count != 0 ? "Yes" : "No", theUser.PIVCheck ? "Yes" : "No", theUser.OMNICheck ? "Yes" : "No" });
							item.Tag = theUser;
							listViewUsers.Items.Add(item);
						}
						DoControlSensitivity();
					}
				} catch( Exception exception ) {
					WindowUtils.ShowInfoMessage("Import Error", exception.Message);
				}
			}
		}

		[Browsable(false)]
		[DefaultValue(null)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool HideApplicationOptions {
			get { return hideApplicationOptions; }
			set
			{
				if( hideApplicationOptions == value ) {
					return;
				}

				// Make this easier to work with
				hideApplicationOptions = value;
				omniCheckCheckBox.Visible = !value;
				applicationOptionsLabel.Visible = !value;
				pivCheckCheckBox.Visible = !value;
				listViewUsers.Columns.Remove(fingerprintsColumnHeader);
				listViewUsers.Columns.Remove(omniCheckColumnHeader);
				listViewUsers.Columns.Remove(pivCheckColumnHeader);

				// Suspend for the purposes of changing the layout
				SuspendLayout();
				// Save this to perform calculations
				int offset = passwordTextBox.Location.Y - userRoleComboBox.Location.Y - userRoleComboBox.Height - userRoleComboBox.Margin.Bottom - userRoleComboBox.Margin.Top;
				Height -= offset;
				listViewUsers.Height += offset;
				// We have to position all of these by hand
				nameLabel.Location = new Point(nameLabel.Location.X, nameLabel.Location.Y + offset);
				nameTextBox.Location = new Point(nameTextBox.Location.X, nameTextBox.Location.Y + offset);
				ssoCheckBox.Location = new Point(ssoCheckBox.Location.X, ssoCheckBox.Location.Y + offset);
				userIdLabel.Location = new Point(userIdLabel.Location.X, userIdLabel.Location.Y + offset);
				userIdTextBox.Location = new Point(userIdTextBox.Location.X, userIdTextBox.Location.Y + offset);
				userRoleLabel.Location = new Point(userRoleLabel.Location.X, userRoleLabel.Location.Y + offset);
				userRoleComboBox.Location = new Point(userRoleComboBox.Location.X, userRoleComboBox.Location.Y + offset);

				if (!value) {
					listViewUsers.Columns.Add(pivCheckColumnHeader);
					listViewUsers.Columns.Add(omniCheckColumnHeader);
					listViewUsers.Height += offset;
					// We have to position all of these by hand -- going back to where they were
					nameLabel.Location = new Point(nameLabel.Location.X, nameLabel.Location.Y - offset);
					nameTextBox.Location = new Point(nameTextBox.Location.X, nameTextBox.Location.Y - offset);
					ssoCheckBox.Location = new Point(ssoCheckBox.Location.X, ssoCheckBox.Location.Y - offset);
					userIdLabel.Location = new Point(userIdLabel.Location.X, userIdLabel.Location.Y - offset);
					userIdTextBox.Location = new Point(userIdTextBox.Location.X, userIdTextBox.Location.Y - offset);
					userRoleLabel.Location = new Point(userRoleLabel.Location.X, userRoleLabel.Location.Y - offset);
					userRoleComboBox.Location = new Point(userRoleComboBox.Location.X, userRoleComboBox.Location.Y - offset);
				} else {
					listViewUsers.Columns.Add(fingerprintsColumnHeader);
				}

				ResumeLayout();
			}
		}

		[Browsable(false)]
		[DefaultValue(null)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ICollection<IUser> Users {
			get
			{
				IList<IUser> users = new List<IUser>();
				foreach( ListViewItem listViewItem in listViewUsers.Items ) {
					users.Add((IUser)listViewItem.Tag);
				}
				return users;
			}
			set
			{
				listViewUsers.Items.Clear();
				if( value == null ) {
					// Nothing to see here
					return;
				}
				
				foreach( IUser theUser in value ) {
					// Skip this user if he or she doesn't have an authentication mechanism for the application
					if( !hideApplicationOptions || theUser.PIVCheck ) {
						var listViewItem = new ListViewItem();
						listViewItem.Name = theUser.UserId;
						listViewItem.SubItems.Clear();
						listViewItem.SubItems.Add(theUser.Name);
						listViewItem.SubItems.Add(theUser.Role.ToString());
						listViewItem.SubItems.Add(theUser.Fingerprints != null && theUser.Fingerprints.Count != 0 ? "Yes": "No");
						listViewItem.SubItems.Add(theUser.PIVCheck ? "Yes": "No");
						listViewItem.SubItems.Add(theUser.OMNICheck ? "Yes": "No");
						listViewItem.Tag = new User(theUser);
						listViewItem.Text = theUser.UserId;
						listViewUsers.Items.Add(listViewItem);
					}
				}
			}
		}
		
		private void ApplyUserChanges()
		{
			if( user == null ) {
				return;
			}

			ListViewItem selectedListViewItem = listViewUsers.SelectedItems.Count == 1 ? listViewUsers.SelectedItems[0] : null;

			// If there is no check for PIV, be sure to set something in the user
			if( !pivCheckCheckBox.Visible ) {
				user.AddedOnClient = true;
				user.PIVCheck = true;
			}
			ssoCheckBox.Checked = user.IsSso;
			user.LastModified = DateTime.UtcNow;
			
			// Don't update while we're still inserting the item
		 	listViewUsers.BeginUpdate();
			if( selectedListViewItem == null ) {
		        // We don't have one, so create it
				selectedListViewItem = new ListViewItem();
				selectedListViewItem.Name = user.UserId;
				selectedListViewItem.Selected = true;
				selectedListViewItem.SubItems.Clear();
				selectedListViewItem.SubItems.Add(user.Name);
				selectedListViewItem.SubItems.Add(user.Role.ToString());
				selectedListViewItem.SubItems.Add(user.Fingerprints != null && user.Fingerprints.Count != 0 ? "Yes": "No");
				selectedListViewItem.SubItems.Add(user.PIVCheck ? "Yes": "No");
				selectedListViewItem.SubItems.Add(user.OMNICheck ? "Yes": "No");
				selectedListViewItem.Tag = new User(user);
				selectedListViewItem.Text = user.UserId;
				listViewUsers.Items.Add(selectedListViewItem);
			} else {
				// Update this item
				selectedListViewItem.Selected = true;
				selectedListViewItem.SubItems.Clear();
				selectedListViewItem.SubItems.Add(user.Name);
				selectedListViewItem.SubItems.Add(user.Role.ToString());
				selectedListViewItem.SubItems.Add(user.Fingerprints != null && user.Fingerprints.Count != 0 ? "Yes": "No");
				selectedListViewItem.SubItems.Add(user.PIVCheck ? "Yes": "No");
				selectedListViewItem.SubItems.Add(user.OMNICheck ? "Yes": "No");
				selectedListViewItem.Tag = new User(user);
				selectedListViewItem.Text = user.UserId;
			}
			listViewUsers.EndUpdate();
		}

		private int CountAdministrators()
		{
			int count = 0;
			foreach (ListViewItem item in listViewUsers.Items) {
				var theUser = (IUser)item.Tag;
				if( theUser.Role == UserRole.Administrator ) {
					count++;
				}
			}
			return count;
		}
		
		private bool IsSelectedUserModified()
		{
			// If no user, there is nothing to compare with
			if( user == null ) {
				return false;
			}

			// No selected userss
			if( listViewUsers.SelectedItems.Count == 0 ) {
				// If there isn't an item, anything entered counts as a change
				return true;
			} else {
				// More than one item selected
				if( listViewUsers.SelectedItems.Count >= 2 ) {
					return false;
				}
				
				var selectedUser = (IUser)listViewUsers.SelectedItems[0].Tag;
				// No item wrapped in this selected item
				if( selectedUser == null ) {
					return false;
				}
				
				return
					// Different description
					!Equals(user.Description, selectedUser.Description)
					// Different fingerprints
					|| !Equals(user.Fingerprints, selectedUser.Fingerprints)
					// Different single sign on
					|| !Equals(user.IsSso, selectedUser.IsSso)
					// Different name
					|| !Equals(user.Name, selectedUser.Name)
					// Different Omni selection
					|| !Equals(user.OMNICheck, selectedUser.OMNICheck)
					// Different passsword
					|| !Equals(user.Password, selectedUser.Password)
					// Different PIV selection
					|| !Equals(user.PIVCheck, selectedUser.PIVCheck)
					// Different user id
					|| !Equals(user.UserId, selectedUser.UserId)
					// Different user role
					|| !Equals(user.Role, selectedUser.Role);
			}
		}

		public void DoControlSensitivity()
		{
			// If we don't have a user id, we can't do anything
			createButton.Enabled = listViewUsers.SelectedItems.Count == 0 && nameTextBox.Text.Trim().Length != 0 &&
			                       userIdTextBox.Text.Trim().Length > 2 && userRoleComboBox.SelectedIndex != -1;
			// We have to do password stuff only if this isn't SSO
			if( !ssoCheckBox.Checked ) {
				// A minimum, arbitrary number to ensure a decent password
				createButton.Enabled = createButton.Enabled && passwordTextBox.Text.Trim().Length >= 8 && passwordTextBox.Text.Trim() == verifyPasswordTextBox.Text.Trim();
			}
			
			// If the user has been modified, allow the change
			bool changed = IsSelectedUserModified();
			// Only if all the rest of it has been enabled should we enable it
			createButton.Enabled = createButton.Enabled && changed;
			createButton.BackColor = createButton.Enabled && changed ? Color.DarkOrange : SystemColors.Control;
			
			// Keys validation
			passwordPictureBox.Visible = !ssoCheckBox.Checked;
			passwordPictureBox.Image = passwordTextBox.Text.Trim().Length >= 8 ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
			verifyPasswordPictureBox.Visible = !ssoCheckBox.Checked;
			verifyPasswordPictureBox.Image = passwordTextBox.Text.Trim().Length >= 8 && passwordTextBox.Text.Trim() == verifyPasswordTextBox.Text.Trim() ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;

			// Only allow singleton changes
			userRoleComboBox.Enabled = listViewUsers.SelectedItems.Count < 2;
			// Make sure this guy doesn't have the trump card
			if( listViewUsers.SelectedItems.Count == 1 ) {
				var selectedUser = (IUser)listViewUsers.SelectedItems[0].Tag;
				userRoleComboBox.Enabled = selectedUser.Role != UserRole.Administrator || CountAdministrators() != 1;
			}
			removeUserToolStripMenuItem.Enabled = listViewUsers.SelectedItems.Count > 0;

			// Allow changes to the input controls if we haven't selected more than one user
			nameTextBox.Enabled = listViewUsers.SelectedItems.Count < 2;
			notesTextBox.Enabled = listViewUsers.SelectedItems.Count < 2;
			passwordTextBox.Enabled = listViewUsers.SelectedItems.Count < 2 && !ssoCheckBox.Checked;
			userIdTextBox.Enabled = listViewUsers.SelectedItems.Count < 2;
			verifyPasswordTextBox.Enabled = listViewUsers.SelectedItems.Count < 2 && !ssoCheckBox.Checked;
		}

		private void SetUser(IUser theUser)
		{
			// Handle a null option to clear out the controls for entry
			user = null;
			nameTextBox.Text = string.Empty;
			notesTextBox.Text = string.Empty;
			omniCheckCheckBox.Checked = false;
			passwordTextBox.Text = string.Empty;
			pivCheckCheckBox.Checked = false;
			ssoCheckBox.Checked = false;
			userIdTextBox.Text = string.Empty;
			userRoleComboBox.SelectedIndex = -1;
			verifyPasswordTextBox.Text = string.Empty;

			// Now set us up, as long as we aren't nulling out the selection
			if( theUser != null ) {
				nameTextBox.Text = theUser.Name;
				notesTextBox.Text = theUser.Description;
				omniCheckCheckBox.Checked = theUser.OMNICheck;
				passwordTextBox.Text = theUser.Password;
				pivCheckCheckBox.Checked = theUser.PIVCheck;
				ssoCheckBox.Checked = theUser.IsSso;
				userIdTextBox.Text = theUser.UserId;
				userRoleComboBox.SelectedItem = theUser.Role.ToString();
				verifyPasswordTextBox.Text = theUser.Password;
			}

			// Either way, we need something to work with, but don't do anything with it
			user = new User(theUser);
		}

		private void clearButton_Click(object sender, EventArgs e)
		{
			// Clear the used controls
			listViewUsers.SelectedItems.Clear();
			SetUser(new User());
			listViewUsers_SelectedIndexChanged(sender, e);
		}

		private void createButton_Click(object sender, EventArgs e)
		{
			// This is like an apply command
			if( listViewUsers.SelectedItems.Count == 0 ) {
				ApplyUserChanges();
			}
			DoControlSensitivity();
		}

		private void listViewUsers_SelectedIndexChanged(object sender, EventArgs e)
		{
			switch( listViewUsers.SelectedItems.Count ) {
				case 0:
					SetUser(new User());
					break;
				case 1:
					SetUser((IUser)listViewUsers.SelectedItems[0].Tag);
					break;
				default:
					SetUser(null);
					break;
			}
			DoControlSensitivity();
		}

		private void listViewUsers_ColumnClick(object sender, ColumnClickEventArgs e)
		{
			// Determine if clicked column is already the column that is being sorted.
			if( columnSorter.SortColumn == e.Column && columnSorter.Order == SortOrder.Ascending ) {
				// Reverse the current sort direction for this column.
				columnSorter.Order = SortOrder.Descending;
			} else {
				// Sort in ascending order
				columnSorter.Order = SortOrder.Ascending;
			}
			// Record the data we need for our ListViewItemComparer
			columnSorter.SortColumn = e.Column;
			foreach( ColumnHeader columnHeader in listViewUsers.Columns ) {
				columnHeader.Text = columnHeader.Text.Replace("↑", "");
				columnHeader.Text = columnHeader.Text.Replace("↓", "");
				columnHeader.Text = columnHeader.Text.Trim();
				if( columnSorter.SortColumn == columnHeader.Index && columnSorter.Order == SortOrder.Ascending ) {
					columnHeader.Text = columnHeader.Text + " ↑";
				}
				if( columnSorter.SortColumn == columnHeader.Index && columnSorter.Order == SortOrder.Descending ) {
					columnHeader.Text = columnHeader.Text + " ↓";
				}
			}
			// Sort it
			listViewUsers.Sort();
		}

		private void removeUserToolStripMenuItem_Click(object sender, EventArgs e)
		{
			int count = 0;
			
			// Remove all selected users from our list
			IList<ListViewItem> remove = new List<ListViewItem>();
			foreach( ListViewItem listViewItem in listViewUsers.SelectedItems ) {
				var theUser = (IUser)listViewItem.Tag;
				// The person trying to remove shouldn't be able to remove themselves
				if( theUser.UserId == currentUserId ) {
					MessageBox.Show(string.Format("The user that is currently logged in ({0}) cannot be removed. Log in as another user to remove this one.", currentUserId), "Remove User", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return;
				}

				if( theUser.Role == UserRole.Administrator ) {
					count++;
				}
				remove.Add(listViewItem);
			}

			if( CountAdministrators() == count ) {
				MessageBox.Show("You have selected to remove all of the administrative users configured for this " +
				                "system. You cannot remove these users until a new administrative user has been created " +
				                "to replace them.", "Remove User", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}

			// Remove the items from our listview (we don't remove this from a loop over the selected iteam)
			foreach( ListViewItem l in remove ) {
				listViewUsers.Items.Remove(l);
			}
		}

		private void exportSelectedUsersToolStripMenuItem_Click(object sender, EventArgs e)
		{
			ExportUsers();
			DoControlSensitivity();
		}

		private void importUsersToolStripMenuItem_Click(object sender, EventArgs e)
		{
			ImportUsers();
			DoControlSensitivity();
		}

		private void userIdTextBox_TextChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.UserId = userIdTextBox.Text.Trim();
				// Attempt to determine if this is a Windows account
				user.IsSso = Regex.IsMatch(user.UserId, IsWindowsAccountRegex);
				ssoCheckBox.Checked = user.IsSso;
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void passwordTextBox_TextChanged(object sender, EventArgs e)
		{
			if( user != null && passwordTextBox.Text.Trim() == verifyPasswordTextBox.Text.Trim() ) {
				user.Password = passwordTextBox.Text.Trim();
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void verifyPasswordTextBox_TextChanged(object sender, EventArgs e)
		{
			if( user != null && passwordTextBox.Text.Trim() == verifyPasswordTextBox.Text.Trim() ) {
				user.Password = passwordTextBox.Text.Trim();
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void nameTextBox_TextChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.Name = nameTextBox.Text.Trim();
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void notesTextBox_TextChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.Description = notesTextBox.Text.Trim();
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void userRoleComboBox_SelectedIndexChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.Role = (UserRole)Enum.Parse(typeof(UserRole), userRoleComboBox.SelectedItem.ToString());
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}
		
		private void pivCheckCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.PIVCheck = pivCheckCheckBox.Checked;
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}

		private void omniCheckCheckBox_CheckedChanged(object sender, EventArgs e)
		{
			if( user != null ) {
				user.OMNICheck = omniCheckCheckBox.Checked;
				if( listViewUsers.SelectedItems.Count == 1 ) {
					ApplyUserChanges();
				}
			}
			DoControlSensitivity();
		}
	}
}
