using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Lists the clashes found in a configuration. OK saves it anyway; Cancel goes back to editing.
	/// </summary>
	public class ConflictsForm : Form
	{
		public ConflictsForm(IList<string> conflicts)
		{
			Text = "Configuration Conflicts";
			ClientSize = new Size(520, 260);
			StartPosition = FormStartPosition.CenterParent;
			MinimizeBox = MaximizeBox = false;

			var label = new Label { Dock = DockStyle.Top, Height = 36, Padding = new Padding(6),
				Text = "The following conflicts were found. Click OK to save the configuration anyway, or Cancel to correct it." };
			var list = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };
			foreach (string conflict in conflicts)
			{
				list.Items.Add(conflict);
			}
			var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 34, FlowDirection = FlowDirection.RightToLeft };
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
			buttons.Controls.Add(cancel);
			buttons.Controls.Add(ok);
			Controls.Add(list);
			Controls.Add(label);
			Controls.Add(buttons);
			AcceptButton = ok;
			CancelButton = cancel;
		}
	}
}
