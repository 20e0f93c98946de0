using System;
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Asks the licence server for this system's key and installs what it answers.
	/// </summary>
	public class LicenseKeyDownloadForm : Form
	{
		/// <summary>The licence server; the host is the one SoftwareUpdateForm treats as the licence server.</summary>
		public const string LicenseServerUrl = "http://license-server.example/license/?machineid={0}&systemid={1}&idxcomputerid={2}&lsystemid={3}&product={4}";

		private readonly IApplicationFramework framework;
		private readonly bool save;
		private readonly Label labelStatus = new Label { Dock = DockStyle.Fill, Padding = new Padding(6) };

		public LicenseKeyDownloadForm(IApplicationFramework framework, bool save)
		{
			this.framework = framework;
			this.save = save;
			Text = "Download License Key";
			ClientSize = new Size(420, 120);
			StartPosition = FormStartPosition.CenterParent;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;
			labelStatus.Text = "System ID: " + framework.LicenseController.SystemID + Environment.NewLine +
				"Click Download to get the license key of this system from the license server.";

			var download = new Button { Text = "Download" };
			download.Click += (s, e) =>
			{
				try
				{
					Cursor = Cursors.WaitCursor;
					DownloadKey();
					labelStatus.Text = "The license key was downloaded and installed.";
				}
				catch (Exception ex)
				{
					labelStatus.Text = "Failed to download the license key: " + ex.Message;
				}
				finally
				{
					Cursor = Cursors.Default;
				}
			};
			var close = new Button { Text = "Close", DialogResult = DialogResult.Cancel };
			var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 34, FlowDirection = FlowDirection.RightToLeft };
			buttons.Controls.Add(close);
			buttons.Controls.Add(download);
			Controls.Add(labelStatus);
			Controls.Add(buttons);
			CancelButton = close;
		}

		/// <summary>Throws when the server refuses or answers no key.</summary>
		public void DownloadKey()
		{
			ILicenseController license = framework.LicenseController;
			var request = WebRequest.Create(string.Format(LicenseServerUrl, Uri.EscapeDataString(license.MachineID ?? ""),
				Uri.EscapeDataString(license.SystemID ?? ""), Uri.EscapeDataString(framework.VerificationController.ComputerID ?? ""),
				Uri.EscapeDataString(license.LegacySystemID ?? ""), Uri.EscapeDataString(AppFramework.ApplicationProduct ?? "")));
			string key;
			using (var response = request.GetResponse())
			using (var reader = new StreamReader(response.GetResponseStream()))
			{
				key = reader.ReadToEnd().Split(',')[0].Trim();
			}
			if (key.Length == 0)
			{
				throw new LicenseException("The license server returned no key.");
			}
			license.InstallLicenseKey(key, save);
		}
	}
}
