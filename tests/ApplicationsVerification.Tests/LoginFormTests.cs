using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Evsator.Applications.Verification;
using Xunit;
using static ApplicationsVerification.Tests.UiTestsHelper;

namespace ApplicationsVerification.Tests
{
	public class LoginFormTests
	{
		private static LoginForm Try(string user, string password, out System.Collections.Generic.List<string> messages)
		{
			var form = new LoginForm(Framework);
			form.Show();
			Get<TextBox>(form, "textBoxUserId").Text = user;
			Get<TextBox>(form, "textBoxPassword").Text = password;
			messages = Answering(() => Click(form, "btnOk_Click"));
			return form;
		}

		[Fact]
		public void AdminLogsInWithPasswordAndWrongPasswordIsRefused()
		{
			System.Collections.Generic.List<string> messages;
			var wrong = Try("admin", "wrong", out messages);
			Assert.NotEqual(DialogResult.OK, wrong.DialogResult);
			Assert.Contains(messages, m => m.Contains("Invalid user name or password"));
			wrong.Dispose();

			var right = Try("admin", "password", out messages);
			Assert.Equal(DialogResult.OK, right.DialogResult);
			Assert.Empty(messages);
			right.Dispose();
		}

		/// <summary>
		/// With fingerprint login running beside the password (a SecuGen scanner with no finger on it),
		/// OK closes the form: closing waits for the capture loop, which may be in SetStatusText.
		/// </summary>
		[Fact]
		public void PasswordLoginClosesTheFormWhileTheFingerprintLoginCaptures()
		{
			string scanner = Path.GetTempFileName();
			Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", scanner);
			Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == "SecuGen Capture Device"));
			Framework.Configuration.VerifyFingerprintImage = true;
			bool released = false;
			try
			{
				using (var form = new LoginForm(Framework))
				{
					var login = new System.Windows.Forms.Timer { Interval = 500 };
					login.Tick += (s, e) =>
					{
						login.Stop();
						Get<TextBox>(form, "textBoxUserId").Text = "admin";
						Get<TextBox>(form, "textBoxPassword").Text = "password";
						Click(form, "btnOk_Click");
					};
					login.Start();
					// Were the form to wait for good, this lets it go, so that the test fails rather than hangs.
					using (new System.Threading.Timer(_ => { released = true; Get<ManualResetEvent>(form, "mre").Set(); }, null, 30000, Timeout.Infinite))
						Assert.Equal(DialogResult.OK, form.ShowDialog());
				}
				Assert.False(released);
			}
			finally
			{
				Framework.Configuration.SetCaptureDevice(null);
				Framework.Configuration.VerifyFingerprintImage = false;
				File.Delete(scanner);
			}
		}
	}
}
