using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Config_controls;

[assembly: AssemblyTitle("Verification Workstation")]
[assembly: AssemblyProduct("Verification Workstation")]
[assembly: AssemblyCompany("Evsator")]
[assembly: AssemblyVersion("5.6.1")]

namespace Evsator.Applications.Verification.Workstation
{
	/// <summary>
	/// Logs the operator in, then lets 005's FrameworkController run a session for each card put in
	/// the configured reader, reporting to the main window.
	/// </summary>
	internal static class Program
	{
		[STAThread]
		private static void Main()
		{
			System.Windows.Forms.Application.EnableVisualStyles();
			IApplicationFramework framework = AppFramework.Init();
			var login = new LoginForm(framework);
			DialogResult loggedIn = login.ShowDialog();
			login.Dispose();
			if (loggedIn != DialogResult.OK)
			{
				return;
			}
			System.Windows.Forms.Application.Run(new MainForm(framework));
		}
	}

	/// <summary>The session's progress, one line a step.</summary>
	public class MainForm : Form, IFrameworkProgress
	{
		private readonly IApplicationFramework _framework;
		private readonly IFrameworkController _controller;
		public readonly ListBox Steps = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };

		public MainForm(IApplicationFramework framework)
		{
			_framework = framework;
			_controller = framework.FrameworkController;
			Text = "Verification Workstation";
			ClientSize = new Size(480, 360);
			StartPosition = FormStartPosition.CenterScreen;
			Controls.Add(Steps);
			// 036's configuration forms; the session starts again on the settings they saved.
			var settings = new ToolStripMenuItem("Settings");
			settings.DropDownItems.Add("Server configuration...", null, (s, e) => Configure(new ServerConfiguration(_framework, false)));
			settings.DropDownItems.Add("Devices...", null, (s, e) => Configure(Devices()));
			settings.DropDownItems.Add("License...", null, (s, e) => Configure(new LicenseForm(_framework, false)));
			Controls.Add(MainMenuStrip = new MenuStrip { Items = { settings } });
			Shown += (s, e) => StartSession();
			FormClosed += (s, e) => _controller.Stop();
		}

		private void StartSession()
		{
			// The session falls back to the first reader only once a card event came; the events
			// need a reader, so the same fallback is taken here when none is configured.
			if (_framework.Configuration.SmartcardReader == null)
			{
				foreach (var reader in _framework.Configuration.CardReaderDevices)
				{
					_framework.Configuration.SetSmartcardDevice(reader);
					break;
				}
			}
			Steps.Items.Add(_framework.Configuration.SmartcardReader == null ? "No smart card reader" : "Insert a card in " + _framework.Configuration.SmartcardReader.Name);
			_controller.Start(this, false, this);
		}

		/// <summary>Shows the dialog; on OK the configuration is read again from what it saved, as the service does when its settings file changes.</summary>
		private void Configure(Form dialog)
		{
			using (dialog)
			{
				if (dialog.ShowDialog(this) != DialogResult.OK)
					return;
			}
			_controller.Stop();
			_framework.ResetConfiguration();
			StartSession();
		}

		/// <summary>036's DeviceConfig on a plain dialog: the reader, the fingerprint scanner and its matching settings.</summary>
		private Form Devices()
		{
			IApplicationConfiguration config = _framework.Configuration;
			var devices = new DeviceConfig { ApplicationFramework = _framework, EnableInteractions = true, Dock = DockStyle.Fill };
			devices.ConfiguredReader = config.ConfiguredCardReader;
			devices.ConfiguredScanner = config.ConfiguredCaptureDevice;
			devices.EnableFingerprintVerification = config.VerifyFingerprintImage;
			devices.FingerprintMatchThreshold = config.FingerprintMatchThreshold;
			devices.LimitFingerprintMatchRetries = config.LimitFingerprintMatchRetries;
			devices.FingerprintMatchRetries = config.FingerprintMatchRetries;
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
			ok.Click += (s, e) =>
			{
				config.SetSmartcardDevice(devices.ConfiguredReader);
				config.SetCaptureDevice(devices.ConfiguredScanner);
				config.VerifyFingerprintImage = devices.EnableFingerprintVerification;
				config.FingerprintMatchThreshold = devices.FingerprintMatchThreshold;
				config.LimitFingerprintMatchRetries = devices.LimitFingerprintMatchRetries;
				config.FingerprintMatchRetries = devices.FingerprintMatchRetries;
				config.Save();
			};
			var dialog = new Form { Text = "Devices", ClientSize = new Size(480, 240), StartPosition = FormStartPosition.CenterParent, AcceptButton = ok };
			dialog.Controls.Add(devices);
			dialog.Controls.Add(ok);
			return dialog;
		}

		public FrameworkProgressArgs Progress(FrameworkProgressArgs args)
		{
			string line = args.CurrentState.ToString();
			if (!string.IsNullOrEmpty(args.Message))
				line += ": " + args.Message;
			else if (args.Exception != null)
				line += ": " + args.Exception.Message;
			else if (args.CurrentState == FrameworkState.InvalidPIN)
				line += ": " + args.AttemptsRemaining + " tries left";
			if (args.Credentials != null && args.CurrentState == FrameworkState.UserAuthenticated)
				line += ": " + args.Credentials.CardholderName + " " + args.Credentials.CardId;
			Invoke(new MethodInvoker(() =>
			{
				Steps.Items.Add(line);
				Steps.TopIndex = Steps.Items.Count - 1;
				// A failed certificate check waits for the operator: Abort stops the session, Retry
				// checks again, Ignore goes on with the checks postponed.
				if (args.CurrentState == FrameworkState.CertificatesNotValidated)
				{
					DialogResult answer = MessageBox.Show(this, args.Message, Text, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning);
					args.PromptResult = answer == DialogResult.Abort ? PromptResult.Stop : answer == DialogResult.Retry ? PromptResult.Retry : PromptResult.Continue;
				}
				// The door that gets the Wiegand message, picked by the operator.
				if (args.CurrentState == FrameworkState.SendingDoorControlMessage)
				{
					using (var passage = new PassagePopupForm { WiegandConverters = _framework.Configuration.DoorControlOptions.WiegandConverters })
						args.WiegandConverter = passage.ShowDialog(this) == DialogResult.OK ? passage.WiegandConverter : null;
				}
			}));
			return args;
		}
	}
}
