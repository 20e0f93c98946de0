using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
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

		/// <summary>
		/// A finger that matches an operator who may not use this application (no Workstation access)
		/// logs nobody in, so the form stays open until it is cancelled.
		/// </summary>
		[Fact]
		public void FingerprintOfAnOperatorWhomLoginRefusesLeavesTheFormOpen()
		{
			string scanner = Path.GetTempFileName();
			const int W = 256, H = 360;
			var random = new Random(1);
			var pixels = Enumerable.Repeat((byte) 230, W * H).ToArray();
			for (int r = 0; r < 14; r++)
			{
				int x0 = random.Next(30, W - 30), y0 = random.Next(30, H - 30);
				double angle = random.NextDouble() * Math.PI;
				for (int t = -20; t <= 20; t++)
					for (int dx = -2; dx <= 2; dx++)
						for (int dy = -2; dy <= 2; dy++)
							pixels[(int) (y0 + t * Math.Sin(angle) + dy) * W + (int) (x0 + t * Math.Cos(angle) + dx)] = 20;
			}
			File.WriteAllBytes(scanner, System.Text.Encoding.ASCII.GetBytes("P5\n" + W + " " + H + "\n255\n").Concat(pixels).ToArray());
			Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", scanner);
			var operatorUser = new User
			{
				UserId = "mobileonly", Password = "secret123", PIVCheck = false,
				Fingerprints = new List<byte[]> { DynamicLoader.Load<IFingerprintScannerDevice>("MorphoTrak Capture Plugin.dll").Acquire(new[] { FingerTypes.RightIndexFinger }, false) }
			};
			Framework.Configuration.Users.Add(operatorUser);
			Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == "MorphoTrak Capture Device"));
			Framework.Configuration.VerifyFingerprintImage = true;
			float threshold = Framework.Configuration.FingerprintMatchThreshold;
			Framework.Configuration.FingerprintMatchThreshold = Framework.VerificationController.DefaultThreshold;
			try
			{
				using (var form = new LoginForm(Framework))
				{
					var cancel = new System.Windows.Forms.Timer { Interval = 5000 };
					cancel.Tick += (s, e) => { cancel.Stop(); form.Close(); };
					cancel.Start();
					Assert.NotEqual(DialogResult.OK, form.ShowDialog());
				}
			}
			finally
			{
				Framework.Configuration.Users.Remove(operatorUser);
				Framework.Configuration.FingerprintMatchThreshold = threshold;
				Framework.Configuration.SetCaptureDevice(null);
				Framework.Configuration.VerifyFingerprintImage = false;
				File.Delete(scanner);
			}
		}
	}
}
