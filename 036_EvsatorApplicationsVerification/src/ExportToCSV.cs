using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Writes the rows and visible columns of a grid to a CSV file the user picks.
	/// </summary>
	public class ExportToCSV : Form
	{
		private readonly DataGridView grid;
		private readonly TextBox textBoxFile = new TextBox { Width = 330 };

		public ExportToCSV(DataGridView grid)
		{
			this.grid = grid;
			Text = "Export to CSV";
			ClientSize = new Size(460, 80);
			StartPosition = FormStartPosition.CenterParent;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;

			var browse = new Button { Text = "Browse..." };
			browse.Click += (s, e) =>
			{
				using (var dialog = new SaveFileDialog { Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*", FileName = textBoxFile.Text })
				{
					if (dialog.ShowDialog(this) == DialogResult.OK)
					{
						textBoxFile.Text = dialog.FileName;
					}
				}
			};
			var export = new Button { Text = "Export" };
			export.Click += (s, e) =>
			{
				try
				{
					Export(textBoxFile.Text);
					DialogResult = DialogResult.OK;
				}
				catch (Exception ex)
				{
					MessageBox.Show(this, "Unable to export: " + ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			};
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
			var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(6) };
			panel.Controls.AddRange(new Control[] { new Label { Text = "File:", AutoSize = true, Margin = new Padding(3, 7, 3, 3) }, textBoxFile, browse, export, cancel });
			Controls.Add(panel);
			AcceptButton = export;
			CancelButton = cancel;
		}

		public string FileName
		{
			get { return textBoxFile.Text; }
			set { textBoxFile.Text = value; }
		}

		/// <summary>A header line of column titles, then one line per row; fields with commas, quotes or line breaks are quoted.</summary>
		public void Export(string fileName)
		{
			var columns = grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToList();
			var text = new StringBuilder();
			text.AppendLine(string.Join(",", columns.Select(c => Quote(c.HeaderText))));
			foreach (DataGridViewRow row in grid.Rows)
			{
				if (row.IsNewRow)
				{
					continue;
				}
				text.AppendLine(string.Join(",", columns.Select(c => Quote(Convert.ToString(row.Cells[c.Index].Value)))));
			}
			File.WriteAllText(fileName, text.ToString());
		}

		private static string Quote(string value)
		{
			return value.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0 ? value : "\"" + value.Replace("\"", "\"\"") + "\"";
		}
	}
}
