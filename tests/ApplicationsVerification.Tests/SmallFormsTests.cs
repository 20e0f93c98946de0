using System.IO;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Wizard;
using Xunit;
using static ApplicationsVerification.Tests.UiTestsHelper;

namespace ApplicationsVerification.Tests
{
	public class SmallFormsTests
	{
		[Fact]
		public void GenerateKeyFormWritesPfxAndCerThenCsrWithKey()
		{
			var certs = Path.Combine(AppFramework.ApplicationDirectory, "certs");
			if (Directory.Exists(certs))
			{
				Directory.Delete(certs, true);
			}
			foreach (int type in new[] { 0, 1 })
			{
				var form = new GenerateKeyForm();
				form.Show();
				Get<ComboBox>(form, "typeComboBox").SelectedIndex = type;
				Get<ComboBox>(form, "keyLengthComboBox").SelectedItem = "1024";
				Get<TextBox>(form, "friendlyNameTextBox").Text = "test";
				Get<TextBox>(form, "commonNameTextBox").Text = "keytest" + type;
				Get<TextBox>(form, "organizationTextBox").Text = "Org";
				Get<TextBox>(form, "countryTextBox").Text = "US";
				Get<TextBox>(form, "passwordTextBox").Text = "secret123";
				Get<TextBox>(form, "confirmPasswordTextBox").Text = "secret123";
				Answering(() => Click(form, "okButton_Click"));
				Assert.Equal(DialogResult.OK, form.DialogResult);
				form.Dispose();
			}
			Assert.True(File.Exists(Path.Combine(certs, "keytest0.pfx")));
			Assert.True(File.Exists(Path.Combine(certs, "keytest0.cer")));
			Assert.Contains("CERTIFICATE REQUEST", File.ReadAllText(Path.Combine(certs, "keytest1.csr")));
			Assert.Contains("ENCRYPTED", File.ReadAllText(Path.Combine(certs, "keytest1.key")));
		}

		[Fact]
		public void LenelDESFireOptionsKeepsThreeSegmentsAndRefusesBadOne()
		{
			var form = new LenelDESFireOptionsForm();
			form.Show();
			string[] keys = { "0011223344556677", "8899AABBCCDDEEFF", "0123456789ABCDEF" };
			for (int i = 0; i < 3; i++)
			{
				Get<TextBox>(form, "textBoxKey" + (i + 1)).Text = keys[i];
				Get<TextBox>(form, "textBoxVerifyKey" + (i + 1)).Text = keys[i];
			}
			Assert.True(Get<Button>(form, "okButton").Enabled);
			Click(form, "buttonOkay_Click");
			Assert.Equal(DialogResult.OK, form.DialogResult);
			var options = form.LenelDESFireOptions;
			Assert.Equal(new byte[] { 0x89, 0xAB, 0xCD, 0xEF }, new[] { options.SegmentThree[4], options.SegmentThree[5], options.SegmentThree[6], options.SegmentThree[7] });

			var bad = new LenelDESFireOptionsForm { LenelDESFireOptions = options };
			bad.Show();
			Get<TextBox>(bad, "textBoxKey2").Text = "XYZ";
			Assert.False(Get<Button>(bad, "okButton").Enabled);
			Get<TextBox>(bad, "textBoxKey2").Text = "8899AABBCCDDEEF0";
			var messages = Answering(() => Click(bad, "buttonOkay_Click"));
			Assert.Contains(messages, m => m.Contains("Key Entry Mismatch"));
			Assert.NotEqual(DialogResult.OK, bad.DialogResult);
			form.Dispose();
			bad.Dispose();
		}

		[Fact]
		public void WizardPagesValidateTheirInput()
		{
			var user = new UserWizardPageControl();
			Get<TextBox>(user, "newPasswordTextBox").Text = "abcd1234";
			Get<TextBox>(user, "verifyNewPasswordTextBox").Text = "abcd1235";
			Assert.False(user.IsPasswordValid);
			user.Password = "abc1234";
			Assert.Equal(string.Empty, user.Password);
			user.Password = "abcd1234";
			Assert.Equal("abcd1234", user.Password);

			// The PACS Service page is validated only once its address and port are tested; a
			// changed port has to be tested again.
			var service = new PacsServiceWizardPageControl { PacsServiceAddress = "127.0.0.1", PacsServicePort = 10100 };
			Assert.False(service.IsPacsServiceValidated);

			var reader = new SmartCardReaderWizardPageControl();
			Assert.False(reader.IsSmartCardReaderValidated);
		}

		[Fact]
		public void ExportAuditLogsExportsAndCleansUp()
		{
			var framework = Framework;
			framework.AuditController.Save(framework.AuditController.Create());
			Assert.True(File.Exists(framework.AuditController.FileName));
			var folder = Path.Combine(Path.GetTempPath(), "auditexport" + System.Guid.NewGuid().ToString("N"));
			var form = new ExportAuditLogsForm(framework);
			form.Show();
			Get<TextBox>(form, "_AuditLogFolderTextBox").Text = folder;
			var messages = Answering(() =>
			{
				Click(form, "_StartButton_Click");
				Pump(4000);
			});
			Assert.Contains(messages, m => m.Contains("Successfully Exported Audit Sessions"));
			Assert.Single(Directory.GetFiles(folder, "*.txt"));
			Assert.False(File.Exists(framework.AuditController.FileName));
			form.Dispose();
		}
	}
}
