using System;
using System.Drawing;
using System.Windows.Forms;

using Evsator.Application.Framework;

namespace Evsator.PivCheck.Blacklists.Plugins
{
	/// <summary>
	/// The settings panel of the TWIC CCL plugin: the CCL and MD5 URLs, the warning and download
	/// intervals, the automatic download, and a manual download of the CCL.
	/// </summary>
	public class TwicCclBlacklistControl : BlacklistControlBase
	{
		private readonly TextBox textBoxUrl = new TextBox();
		private readonly TextBox textBoxMd5 = new TextBox();
		private readonly NumericUpDown numericWarnHours = new NumericUpDown();
		private readonly NumericUpDown numericDownloadHours = new NumericUpDown();
		private readonly CheckBox checkBoxAutoDownload = new CheckBox();
		private readonly Button buttonDownload = new Button();
		private readonly ProgressBar progressBar = new ProgressBar();
		private readonly Label labelLastUpdate = new Label();

		public TwicCclBlacklistControl()
		{
			numericWarnHours.Maximum = numericDownloadHours.Maximum = 10000;
			checkBoxAutoDownload.Text = "Download the CCL automatically";
			buttonDownload.Text = "Download now";
			buttonDownload.Click += buttonDownload_Click;

			// below the Enabled box of BlacklistControlBase
			int y = 35;
			AddRow("CCL URL:", textBoxUrl, ref y);
			AddRow("MD5 URL:", textBoxMd5, ref y);
			AddRow("Warn after (hours):", numericWarnHours, ref y);
			AddRow("Download every (hours):", numericDownloadHours, ref y);
			AddRow("", checkBoxAutoDownload, ref y);
			AddRow("", buttonDownload, ref y);
			AddRow("", progressBar, ref y);
			AddRow("Last update:", labelLastUpdate, ref y);
			Size = new Size(480, y + 10);
		}

		private void AddRow(string caption, Control control, ref int y)
		{
			Controls.Add(new Label { Text = caption, Location = new Point(10, y + 3), AutoSize = true });
			control.Location = new Point(160, y);
			control.Width = 300;
			Controls.Add(control);
			y += 30;
		}

		/// <summary>
		/// Shows the stored TwicCclConfigData, or its defaults when none is stored.
		/// </summary>
		public override void ReadBlacklistConfig(IConfigurationSerializer configurationSerializer)
		{
			TWICCCLPlugin.TwicCclConfigData data =
				configurationSerializer.Get<TWICCCLPlugin.TwicCclConfigData>(TWICCCLPlugin.CONFIG_KEY) ??
				new TWICCCLPlugin.TwicCclConfigData();

			textBoxUrl.Text = data.url;
			textBoxMd5.Text = data.md5;
			numericWarnHours.Value = data.warnHours;
			numericDownloadHours.Value = data.downloadHours;
			checkBoxAutoDownload.Checked = data.autoDownload;
			ShowLastUpdate();
		}

		/// <summary>
		/// Stores the settings as edited under TWICCCLPlugin.CONFIG_KEY.
		/// </summary>
		public override void WriteBlacklistConfig(IConfigurationSerializer configurationSerializer)
		{
			TWICCCLPlugin.TwicCclConfigData data = new TWICCCLPlugin.TwicCclConfigData();
			data.url = textBoxUrl.Text;
			data.md5 = textBoxMd5.Text;
			data.warnHours = (int)numericWarnHours.Value;
			data.downloadHours = (int)numericDownloadHours.Value;
			data.autoDownload = checkBoxAutoDownload.Checked;
			configurationSerializer.Set(TWICCCLPlugin.CONFIG_KEY, data);
		}

		private void ShowLastUpdate()
		{
			DateTime lastUpdate = TWICCCLPlugin.LastUpdate;
			labelLastUpdate.Text = lastUpdate == default(DateTime) ? "never" : lastUpdate.ToString();
		}

		/// <summary>
		/// Downloads the CCL from the URLs shown, and builds the local list.
		/// </summary>
		private void buttonDownload_Click(object sender, EventArgs e)
		{
			OnDownloadStarted(EventArgs.Empty);
			buttonDownload.Enabled = false;
			try
			{
				TWICCCLPlugin.CacheCcl(textBoxUrl.Text, textBoxMd5.Text,
					delegate(string msg, long current, long total)
					{
						progressBar.Value = (int)(100 * Math.Min(current, total) / total);
						progressBar.Refresh();
					});
				ShowLastUpdate();
			}
			catch (Exception x)
			{
				MessageBox.Show(x.Message, "CCL", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			finally
			{
				buttonDownload.Enabled = true;
				OnDownloadCompleted(EventArgs.Empty);
			}
		}
	}
}
