/*
 * Lets the user check a configurable update host for the newest version, then download and launch
 * its installer. The button handlers run on the UI thread, copy the host name into a field and
 * start a worker thread. LookupLatestVersion or DownloadLatestVersion then sends an authenticated
 * HTTPS request built by GetWebRequest. The workers report back only through helpers that marshal
 * onto the UI thread with Invoke, and each worker ends in ThreadComplete. ThreadComplete restores
 * the buttons and, after a finished download, offers to run the installer and close the parent
 * form. The downloading flag is shared between threads and also acts as the cancel signal.
 */
namespace Evsator.Applications.Verification
{
	using System;
	using System.ComponentModel;
	using System.Diagnostics;
	using System.IO;
	using System.Net;
	using System.Net.Security;
	using System.Security.Cryptography;
	using System.Security.Cryptography.X509Certificates;
	using System.Text;
	using System.Text.RegularExpressions;
	using System.Threading;
	using System.Web;
	using System.Windows.Forms;

	using Evsator.Application.Framework;

	/// <summary>
	/// Software Update Form.
	/// </summary>
	public class SoftwareUpdateForm : Form
	{
		#region Fields
		private readonly IApplicationFramework framework;
		private readonly Form parentForm;

		/// <summary>
		/// True while a worker thread runs. Cancel clears it to stop the download loop between
		/// chunks, and ThreadComplete clears it at the end.
		/// </summary>
		private bool downloading;
		private bool downloadComplete;

		/// <summary>
		/// Trimmed body of the query response. It stays null until a check succeeds, so
		/// ThreadComplete shows "Unknown".
		/// </summary>
		private string latest;
		/// <summary>
		/// Host name copied from the text box on the UI thread, so the worker threads read this
		/// field instead of the control.
		/// </summary>
		private string server;

		private readonly string downloadPath;

		private IContainer components;
		private Label label1;
		private Label label2;
		private Label labelCurrent;
		private Label labelLatest;
		private Button buttonDownload;
		private Button buttonCancel;
		private ProgressBar progressBar;
		private System.Windows.Forms.Timer timer;
		private Label label3;
		private Button buttonCheck;
		private TextBox textBoxServer;
		private HelpProvider helpProvider;
		#endregion

		/// <summary>
		/// Initializes a new instance of the <see cref="SoftwareUpdateForm"/> class.
		/// </summary>
		/// <param name="parentForm">The parent form.</param>
		/// <param name="framework">The framework.</param>
		public SoftwareUpdateForm(Form parentForm, IApplicationFramework framework)
		{
			this.parentForm = parentForm;
			this.framework = framework;

			this.InitializeComponent();

			this.helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;

			this.downloadPath = Path.Combine(Path.GetTempPath(), "pivclasslatest.msi");

			// A saved setting wins. If it is empty, the registry value is used and copied into
			// settings. If both are empty, the text box keeps its designer default.
			string setting = Settings.Default.GetString("SoftwareUpdate.Server");
			if (setting == string.Empty)
			{
				setting = RegistryConfiguration.GetValue("SoftwareUpdate.Server", string.Empty);
				if (setting != string.Empty)
				{
					this.textBoxServer.Text = setting;
					Settings.Default["SoftwareUpdate.Server"] = setting;
				}
			}
			else if (!string.IsNullOrEmpty(setting))
			{
				this.textBoxServer.Text = setting;
			}
		}

		private void SoftwareUpdateForm_Load(object sender, EventArgs e)
		{
			this.labelCurrent.Text = AppFramework.ApplicationVersion;
			this.buttonDownload.Enabled = false;
		}

		private void buttonCheck_Click(object sender, EventArgs e)
		{
			this.server = this.textBoxServer.Text;
			this.labelLatest.Text = "Checking...";
			this.buttonCheck.Enabled = false;
			this.buttonDownload.Enabled = false;
			// The timer animates the progress bar as a busy indicator during the version check,
			// which has no byte count to report.
			this.timer.Enabled = true;
			this.downloading = true;

			Settings.Default["SoftwareUpdate.Server"] = this.textBoxServer.Text.Trim();

			Thread thread = new Thread(this.LookupLatestVersion);
			thread.Start();
		}

		private void timer_Tick(object sender, EventArgs e)
		{
			// Steps by 5 and wraps back to the minimum. With the default maximum of 100 and the 50
			// ms interval, one sweep takes 20 ticks, about one second.
			this.progressBar.Value = Math.Min(this.progressBar.Value + 5, this.progressBar.Maximum);

			if (this.progressBar.Value >= this.progressBar.Maximum)
			{
				this.progressBar.Value = this.progressBar.Minimum;
			}
		}

		private void buttonDownload_Click(object sender, EventArgs e)
		{
			this.server = this.textBoxServer.Text;

			this.downloading = true;
			this.buttonDownload.Enabled = false;
			this.buttonCheck.Enabled = false;

			Thread thread = new Thread(this.DownloadLatestVersion);
			thread.Start();
		}

		private void buttonCancel_Click(object sender, EventArgs e)
		{
			if (this.downloading)
			{
				// Only signals the worker. The form stays open, and Cancel stays disabled until
				// ThreadComplete enables it again.
				this.downloading = false;
				this.buttonCancel.Enabled = false;
			}
			else
			{
				this.DialogResult = DialogResult.Cancel;
				this.Close();
			}
		}

		private void LookupLatestVersion()
		{
			// For these two host names a license key is fetched before the version query. If that
			// fetch fails, the check ends without querying.
			if (this.server == "www.update-server.example"
				|| this.server == "license-server.example")
			{
				try
				{
					LicenseKeyDownloadForm frm = new LicenseKeyDownloadForm(this.framework, true);
					frm.DownloadKey();
				}
				catch (Exception ex)
				{
					this.ShowMessageBox("Failed to retrieve license key: " + ex.Message);
					this.ThreadComplete();
					return;
				}
			}

			try
			{
				HttpWebRequest request = this.GetWebRequest(true);
				WebResponse response = request.GetResponse();
				
				using (StreamReader sr = new StreamReader(response.GetResponseStream()))
				{
					// Strips leading and trailing whitespace so the result can be compared as text
					// with the current version label.
					this.latest = Regex.Replace(sr.ReadToEnd(), @"^\s+|\s+$", string.Empty);
				}
			}
			catch (Exception ex)
			{
				this.ShowMessageBox("Failed to check for latest version: " + ex.Message);
			}

			this.ThreadComplete();
		}

		private void DownloadLatestVersion()
		{
			try
			{
				WebResponse response = this.GetWebRequest(false).GetResponse();
				long size = response.ContentLength;

				double adjust = 1;

				// Progress bar limits are int, so large downloads are scaled to a maximum of
				// 4,000,000. A 10,000,000-byte file gives adjust 0.4, so each full 4096-byte chunk
				// advances the bar by 1638.
				if (size > 4000000)
				{
					adjust = 4000000.0 / size;
				}

				this.InitializeProgressBar(size > 4000000 ? 4000000 : (int)size);

				using (Stream input = response.GetResponseStream())
				{
					using (Stream output = new FileStream(this.downloadPath, FileMode.Create))
					{
						if (input != null)
						{
							byte[] buffer = new byte[4096];

							int read = buffer.Length;
							while ((read > 0) && this.downloading)
							{
								read = input.Read(buffer, 0, buffer.Length);

								if (read != 0)
								{
									output.Write(buffer, 0, read);
									this.IncrementProgressBar((int)(read * adjust));
								}
							}

							// False when Cancel cleared the flag before the stream ended, so
							// ThreadComplete will not offer installation.
							this.downloadComplete = this.downloading;
						}
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowMessageBox("Failed to download latest version: " + ex.Message);
			}

			this.ThreadComplete();
		}

		private HttpWebRequest GetWebRequest(bool query)
		{
			string username = this.framework.LicenseController.SystemID;
			string password = this.framework.LicenseController.LicenseKey;

			string product = "desktop";

			// PACS Service overrides
			if (AppFramework.IsPacsService)
			{
				product = this.framework.PACSController.InternalName;

				username = product;
				password = "<PACS_SERVICE_SALT>" + product;

				MD5 md5 = new MD5CryptoServiceProvider();
				md5.ComputeHash(Encoding.UTF8.GetBytes(password));

				StringBuilder output = new StringBuilder();
				for (int i = 0; i < md5.Hash.Length; i++)
				{
					output.Append(md5.Hash[i].ToString("X2"));
				}

				password = output.ToString();
			}

			WebRequest request = WebRequest.Create(string.Format("https://{0}/latest-{1}/?action={2}&product={3}", this.server, product, query ? "query" : "download", product));
			request.Credentials = new NetworkCredential(username, password);

			return (HttpWebRequest)request;
		}

		private delegate void ShowMessageBoxDelegate(string message);

		private void ShowMessageBox(string message)
		{
			// Called from worker threads. Invoke blocks the worker until the message box is
			// dismissed on the UI thread.
			if (this.InvokeRequired)
			{
				this.Invoke(new ShowMessageBoxDelegate(this.ShowMessageBox), new object[] { message });
			}
			else
			{
				MessageBox.Show(message, @"Error");
			}
		}

		private delegate void ThreadCompleteDelegate();

		private void ThreadComplete()
		{
			if (this.InvokeRequired)
			{
				this.Invoke(new ThreadCompleteDelegate(this.ThreadComplete));
			}
			else
			{
				// Runs on the UI thread after each worker exit, whether it succeeded or failed,
				// and returns the controls to their idle state.
				this.downloading = false;

				this.timer.Enabled = false;
				this.progressBar.Visible = false;

				this.labelLatest.Text = this.latest ?? "Unknown";

				// Plain string comparison of the two labels. Any difference, including "Unknown",
				// enables the download.
				this.buttonDownload.Enabled = this.labelCurrent.Text != this.labelLatest.Text;
				this.buttonCheck.Enabled = true;
				this.buttonCancel.Enabled = true;

				if (this.downloadComplete)
				{
					if (MessageBox.Show("In order to install the latest version,\r\nthe application will need to be shutdown.\r\nWould you like to continue?", "Install latest?", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
					{
						// Shell open lets Windows choose the handler for the downloaded file. This
						// dialog closes first, then the parent form.
						Process.Start(new ProcessStartInfo { FileName = this.downloadPath, Verb = "open", UseShellExecute = true });

						this.DialogResult = DialogResult.OK;
						this.Close();

						this.parentForm.Close();
					}
				}

				// Reset so that a later check completing does not offer installation again.
				this.downloadComplete = false;
			}
		}

		private delegate void InitializeProgressBarDelegate(int max);

		private void InitializeProgressBar(int max)
		{
			if (this.InvokeRequired)
			{
				this.Invoke(new InitializeProgressBarDelegate(this.InitializeProgressBar), new object[] { max });
			}
			else
			{
				this.progressBar.Minimum = 0;
				this.progressBar.Visible = true;

				this.progressBar.Minimum = 0;
				this.progressBar.Maximum = max;
			}
		}

		private delegate void IncrementProgerssBarDelegate(int value);

		private void IncrementProgressBar(int value)
		{
			if (this.InvokeRequired)
			{
				this.Invoke(new IncrementProgerssBarDelegate(this.IncrementProgressBar), new object[] { value });
			}
			else
			{
				// An increment that would pass Maximum is skipped rather than clamped, so the bar
				// can stop short of full.
				this.progressBar.Value += this.progressBar.Value + value > this.progressBar.Maximum ? 0 : value;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">A boolean indicating if resources should be clean.</param>
		protected override void Dispose(bool disposing)
		{
			// The container owns the designer timer, so disposing it also stops the timer's ticks.
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}

			base.Dispose(disposing);
		}

		/// <summary>
		/// Method to initialize the windows form components.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new Container();
			this.label1 = new Label();
			this.label2 = new Label();
			this.labelCurrent = new Label();
			this.labelLatest = new Label();
			this.buttonDownload = new Button();
			this.buttonCancel = new Button();
			this.progressBar = new ProgressBar();
			this.timer = new System.Windows.Forms.Timer(this.components);
			this.label3 = new Label();
			this.buttonCheck = new Button();
			this.textBoxServer = new TextBox();
			this.helpProvider = new HelpProvider();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(24, 128);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(44, 13);
			this.label1.TabIndex = 3;
			this.label1.Text = "Current:";
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(24, 145);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(39, 13);
			this.label2.TabIndex = 5;
			this.label2.Text = "Latest:";
			// 
			// labelCurrent
			// 
			this.labelCurrent.AutoSize = true;
			this.labelCurrent.Location = new System.Drawing.Point(66, 128);
			this.labelCurrent.Name = "labelCurrent";
			this.labelCurrent.Size = new System.Drawing.Size(53, 13);
			this.labelCurrent.TabIndex = 4;
			this.labelCurrent.Text = "Unknown";
			// 
			// labelLatest
			// 
			this.labelLatest.AutoSize = true;
			this.labelLatest.Location = new System.Drawing.Point(66, 145);
			this.labelLatest.Name = "labelLatest";
			this.labelLatest.Size = new System.Drawing.Size(53, 13);
			this.labelLatest.TabIndex = 6;
			this.labelLatest.Text = "Unknown";
			// 
			// buttonDownload
			// 
			this.buttonDownload.Location = new System.Drawing.Point(59, 198);
			this.buttonDownload.Name = "buttonDownload";
			this.buttonDownload.Size = new System.Drawing.Size(75, 23);
			this.buttonDownload.TabIndex = 8;
			this.buttonDownload.Text = "Download latest";
			this.buttonDownload.UseVisualStyleBackColor = true;
			this.buttonDownload.Click += new EventHandler(this.buttonDownload_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.Location = new System.Drawing.Point(140, 198);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(75, 23);
			this.buttonCancel.TabIndex = 9;
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.UseVisualStyleBackColor = true;
			this.buttonCancel.Click += new EventHandler(this.buttonCancel_Click);
			// 
			// progressBar
			// 
			this.progressBar.Location = new System.Drawing.Point(27, 167);
			this.progressBar.Name = "progressBar";
			this.progressBar.Size = new System.Drawing.Size(229, 23);
			this.progressBar.TabIndex = 7;
			// 
			// timer
			// 
			this.timer.Interval = 50;
			this.timer.Tick += new EventHandler(this.timer_Tick);
			// 
			// label3
			// 
			this.label3.Font = new System.Drawing.Font("Tahoma", 8F);
			this.label3.Location = new System.Drawing.Point(12, 9);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(258, 62);
			this.label3.TabIndex = 0;
			this.label3.Text = "A connection will be made to the site below to check for the latest version of th" +
				"e software.  If a newer version is available it can optionally be downloaded and" +
				" installed for you.";
			// 
			// buttonCheck
			// 
			this.buttonCheck.Location = new System.Drawing.Point(60, 98);
			this.buttonCheck.Name = "buttonCheck";
			this.buttonCheck.Size = new System.Drawing.Size(156, 23);
			this.buttonCheck.TabIndex = 2;
			this.buttonCheck.Text = "Check for latest version";
			this.buttonCheck.UseVisualStyleBackColor = true;
			this.buttonCheck.Click += new EventHandler(this.buttonCheck_Click);
			// 
			// textBoxServer
			// 
			this.textBoxServer.Location = new System.Drawing.Point(15, 70);
			this.textBoxServer.Name = "textBoxServer";
			this.textBoxServer.Size = new System.Drawing.Size(255, 20);
			this.textBoxServer.TabIndex = 1;
			this.textBoxServer.Text = "www.update-server.example";
			// 
			// SoftwareUpdateForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.AutoSize = true;
			this.ClientSize = new System.Drawing.Size(282, 228);
			this.ControlBox = false;
			this.Controls.Add(this.textBoxServer);
			this.Controls.Add(this.buttonCheck);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.progressBar);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonDownload);
			this.Controls.Add(this.labelLatest);
			this.Controls.Add(this.labelCurrent);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.helpProvider.SetHelpKeyword(this, "Software-Update-Form.html");
			this.helpProvider.SetHelpNavigator(this, HelpNavigator.Topic);
			this.Name = "SoftwareUpdateForm";
			this.helpProvider.SetShowHelp(this, true);
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = @"Software Update";
			this.Load += new EventHandler(this.SoftwareUpdateForm_Load);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
