using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Config_controls;
using Xunit;
using static ApplicationsVerification.Tests.UiTestsHelper;

namespace ApplicationsVerification.Tests
{
	public class ConfigurationFormsTests
	{
		[Fact]
		public void ServerConfigurationKeepsChangedPortAndAddedUser()
		{
			var framework = Framework;
			var form = new ServerConfiguration(framework, false);
			form.Show();
			Get<PACSServiceConfig>(form, "pacsServiceConfig").ServerPort = 10123;
			// A cleared ID publishing port is read as 0, not thrown on.
			Get<TextBox>(Get<IdPublishConfig>(form, "idPublisherConfig"), "textBoxPort").Text = "";
			var users = Get<UsersConfig>(form, "usersConfig");
			// A new user id each run: the saved configuration outlives the run.
			string userId = "operator" + System.DateTime.Now.Ticks;
			Get<TextBox>(users, "userIdTextBox").Text = userId;
			Get<TextBox>(users, "nameTextBox").Text = "Operator One";
			Get<TextBox>(users, "passwordTextBox").Text = "secret123";
			Get<TextBox>(users, "verifyPasswordTextBox").Text = "secret123";
			Get<CheckBox>(users, "pivCheckCheckBox").Checked = true;
			Click(users, "createButton_Click");
			var messages = Answering(() => Click(form, "buttonOk_Click"));
			Assert.Equal(DialogResult.OK, form.DialogResult);
			form.Dispose();

			var reopened = new ServerConfiguration(framework, false);
			reopened.Show();
			Assert.Equal(10123, Get<PACSServiceConfig>(reopened, "pacsServiceConfig").ServerPort);
			Assert.Contains(Get<UsersConfig>(reopened, "usersConfig").Users, u => u.UserId == userId);
			reopened.Dispose();
		}

		/// <summary>What the users and ID publishing clients export to CSV, their import reads back whole.</summary>
		[Fact]
		public void ExportedUsersAndIdPublishClientsImportWhole()
		{
			string usersFile = Path.GetTempFileName() + ".csv", clientsFile = Path.GetTempFileName() + ".csv";
			try
			{
				var users = new UsersConfig();
				users.Users = new IUser[] { new User { UserId = "admin", Password = "password", Role = UserRole.Administrator, Fingerprints = new List<byte[]> { new byte[] { 1, 2, 3 } } } };
				Answering(users.ExportUsers, FileDialog(usersFile));
				users.Users = null;
				Answering(users.ImportUsers, FileDialog(usersFile));
				Assert.Equal(new byte[] { 1, 2, 3 }, users.Users.Single().Fingerprints.Single());

				var clients = new IdPublishConfig();
				clients.Clients = new ISdkClient[] { new SdkClient { IPAddress = "10.0.0.7", Description = "Gate 2, north" } };
				Answering(() => Click(clients, "exportIdPublishClientsToolStripMenuItem_Click"), FileDialog(clientsFile));
				clients.Clients = new ISdkClient[0];
				Answering(() => Click(clients, "importIdPublishClientsToolStripMenuItem_Click"), FileDialog(clientsFile));
				Assert.Equal("Gate 2, north", clients.Clients.Single().Description);
			}
			finally
			{
				File.Delete(usersFile);
				File.Delete(clientsFile);
			}
		}

		[Fact]
		public void ClientConfigurationIsSavedAndReloaded()
		{
			var framework = Framework;
			var form = new ClientConfigurationForm(framework);
			form.Show();
			Get<ClientParametersConfig>(form, "clientParametersControl").PromptCardholderForPin = true;
			var files = Get<FilesConfig>(form, "filesConfig");
			files.SendFiles = true;
			files.Directories = new[] { "uploads" };
			Answering(() => Click(form, "buttonOk_Click"));
			Assert.Equal(DialogResult.OK, form.DialogResult);
			form.Dispose();
			Assert.True(Directory.Exists(Path.Combine(AppFramework.ApplicationDirectory, "uploads")));

			var reopened = new ClientConfigurationForm(framework);
			reopened.Show();
			Assert.True(Get<ClientParametersConfig>(reopened, "clientParametersControl").PromptCardholderForPin);
			Assert.Equal(new[] { "uploads" }, Get<FilesConfig>(reopened, "filesConfig").Directories.ToArray());
			reopened.Dispose();
		}

		[Fact]
		public void LicenseFormShowsSystemIdAndRefusesBadKey()
		{
			var framework = Framework;
			var form = new LicenseForm(framework, false);
			form.Show();
			Assert.False(string.IsNullOrEmpty(framework.LicenseController.SystemID));
			Assert.Equal(framework.LicenseController.SystemID, Get<TextBox>(form, "systemIdTextBox").Text);
			var key = Get<TextBox>(form, "textBoxLicenseKey");
			key.Text = "NOT-A-KEY-1234";
			Assert.Equal(System.Drawing.Color.Red, key.ForeColor);
			Assert.False(framework.LicenseController.IsLicensed);
			Answering(() => Click(form, "cancelButton_Click"));
			form.Dispose();
		}

		[Fact]
		public void ServerConfigurationKeepsPkiAndTwicPluginSettings()
		{
			var framework = Framework;
			var form = new ServerConfiguration(framework, false);
			form.Show();
			var pki = form.PkiBlacklistControl;
			var twic = form.TwicCclBlacklistControl;
			pki.BlacklistEnabled = twic.BlacklistEnabled = true;
			var model = (ComboBox) pki.Controls.Find("_PkiModelComboBox", true)[0];
			int newModel = (model.SelectedIndex + 1) % model.Items.Count;
			model.SelectedIndex = newModel;
			string url = "file:///tmp/ccl-" + System.Guid.NewGuid().ToString("N") + ".csv";
			Get<TextBox>(twic, "textBoxUrl").Text = url;
			var messages = Answering(() => Click(form, "buttonOk_Click"));
			Assert.Empty(messages);
			Assert.Equal(DialogResult.OK, form.DialogResult);
			form.Dispose();

			var reopened = new ServerConfiguration(framework, false);
			reopened.Show();
			Assert.True(reopened.PkiBlacklistControl.BlacklistEnabled);
			Assert.True(reopened.TwicCclBlacklistControl.BlacklistEnabled);
			Assert.Equal(newModel, ((ComboBox) reopened.PkiBlacklistControl.Controls.Find("_PkiModelComboBox", true)[0]).SelectedIndex);
			Assert.Equal(url, Get<TextBox>(reopened.TwicCclBlacklistControl, "textBoxUrl").Text);
			reopened.Dispose();
		}

		[Fact]
		public void ServerConfigurationShowsConflictsOnAPortClashAndStaysOpenOnCancel()
		{
			var form = new ServerConfiguration(Framework, false);
			form.Show();
			int xmlRpcPort = Get<ReaderServicesClientListControl>(form, "rsClientsControl").XmlRpcApiPort;
			Get<PACSServiceConfig>(form, "pacsServiceConfig").ServerPort = xmlRpcPort;
			string[] conflicts = null;
			Answering(() => Click(form, "buttonOk_Click"), dialog =>
			{
				if (!(dialog is ConflictsForm))
				{
					return false;
				}
				conflicts = dialog.Controls.OfType<ListBox>().Single().Items.Cast<string>().ToArray();
				((Button) dialog.CancelButton).PerformClick();
				return true;
			});
			Assert.Contains("Two or more services have the same port number: " + xmlRpcPort, conflicts.Last());
			Assert.Equal(DialogResult.None, form.DialogResult);
			form.Dispose();
		}

		[Fact]
		public void ClientInfoDialogKeepsItsDoorControlConverter()
		{
			var dialog = new ClientInfoDialog(Framework) { SystemID = "WS-0001", Description = "Lobby" };
			dialog.Show();
			var passage = Get<PassageConfig>(dialog, "passageConfig");
			Get<CheckBox>(passage, "usePassageOptionCheckBox").Checked = true;
			Answering(() => Click(passage, "addButton_Click"), form =>
			{
				if (!(form is WiegandConverterForm))
				{
					return false;
				}
				Get<TextBox>(form, "descriptionTextBox").Text = "Front door";
				Get<TextBox>(form, "networkAddressTextBox").Text = "127.0.0.1";
				Get<TextBox>(form, "portNumberTextBox").Text = "10005";
				Get<Button>(form, "okButton").PerformClick();
				return true;
			});
			var options = dialog.DoorControlOptions;
			dialog.Dispose();
			Assert.True(options.UseDoorControl);
			var converter = options.WiegandConverters.Single();
			Assert.Equal("Front door 127.0.0.1 10005", converter.Description + " " + converter.Address + " " + converter.PortNumber);

			var reopened = new ClientInfoDialog(Framework) { SystemID = "WS-0001", Description = "Lobby", DoorControlOptions = options };
			reopened.Show();
			passage = Get<PassageConfig>(reopened, "passageConfig");
			Assert.True(Get<CheckBox>(passage, "usePassageOptionCheckBox").Checked);
			Assert.Equal("Front door", Get<ListView>(passage, "listView").Items.Cast<ListViewItem>().Single().Text);
			reopened.Dispose();
		}
	}
}
