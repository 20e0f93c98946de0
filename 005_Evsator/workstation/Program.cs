using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;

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
			if (new LoginForm(framework).ShowDialog() != DialogResult.OK)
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
			Shown += (s, e) =>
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
			};
			FormClosed += (s, e) => _controller.Stop();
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
