using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// Whether the workstation sends its files and logs to the server, and the directories (one a line) it sends.
	/// </summary>
	public class FilesConfig : UserControl
	{
		private readonly CheckBox checkBoxSendFiles = new CheckBox { Text = "Send files to server", AutoSize = true, Dock = DockStyle.Top };
		private readonly CheckBox checkBoxSendLogs = new CheckBox { Text = "Send logs to server", AutoSize = true, Dock = DockStyle.Top };
		private readonly TextBox textBoxDirectories = new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill };

		public FilesConfig()
		{
			var groupBox = new GroupBox { Text = "Files", Dock = DockStyle.Fill };
			groupBox.Controls.Add(textBoxDirectories);
			groupBox.Controls.Add(new Label { Text = "Directories:", AutoSize = true, Dock = DockStyle.Top });
			groupBox.Controls.Add(checkBoxSendLogs);
			groupBox.Controls.Add(checkBoxSendFiles);
			Controls.Add(groupBox);
			checkBoxSendFiles.CheckedChanged += (s, e) => textBoxDirectories.Enabled = checkBoxSendFiles.Checked;
			textBoxDirectories.Enabled = false;
		}

		[Browsable(false)] public bool SendFiles { get { return checkBoxSendFiles.Checked; } set { checkBoxSendFiles.Checked = value; } }

		[Browsable(false)] public bool SendLogs { get { return checkBoxSendLogs.Checked; } set { checkBoxSendLogs.Checked = value; } }

		/// <summary>A new list of the non-blank lines on each read.</summary>
		public IList<string> Directories
		{
			get
			{
				return textBoxDirectories.Lines.Select(l => l.Trim()).Where(l => l.Length > 0).ToList();
			}
			set { textBoxDirectories.Lines = value == null ? new string[0] : value.ToArray(); }
		}
	}
}
