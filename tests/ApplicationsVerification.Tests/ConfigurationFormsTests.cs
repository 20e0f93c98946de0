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
			var users = Get<UsersConfig>(form, "usersConfig");
			Get<TextBox>(users, "userIdTextBox").Text = "operator1";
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
			Assert.Contains(Get<UsersConfig>(reopened, "usersConfig").Users, u => u.UserId == "operator1");
			reopened.Dispose();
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
	}
}
