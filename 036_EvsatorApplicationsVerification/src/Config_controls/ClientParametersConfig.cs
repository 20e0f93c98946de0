using System.ComponentModel;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// The workstation's yes/no parameters, each on a check box that its Show flag hides.
	/// </summary>
	public class ClientParametersConfig : UserControl
	{
		private readonly GroupBox groupBox = new GroupBox { Text = "Client Parameters", Dock = DockStyle.Fill, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink };
		private readonly FlowLayoutPanel panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false };
		private readonly CheckBox checkBoxPin = new CheckBox { Text = "Prompt cardholder for PIN", AutoSize = true };
		private readonly CheckBox checkBoxRegister = new CheckBox { Text = "Prompt operator to register unregistered credentials", AutoSize = true };
		private readonly CheckBox checkBoxAudit = new CheckBox { Text = "Save audit records to server", AutoSize = true };
		private readonly CheckBox checkBoxSynchronize = new CheckBox { Text = "Synchronize with server on startup", AutoSize = true };

		public ClientParametersConfig()
		{
			panel.Controls.AddRange(new Control[] { checkBoxPin, checkBoxRegister, checkBoxAudit, checkBoxSynchronize });
			groupBox.Controls.Add(panel);
			Controls.Add(groupBox);
		}

		[Browsable(false)] public bool PromptCardholderForPin { get { return checkBoxPin.Checked; } set { checkBoxPin.Checked = value; } }

		[Browsable(false)] public bool PromptOperatorToRegister { get { return checkBoxRegister.Checked; } set { checkBoxRegister.Checked = value; } }

		[Browsable(false)] public bool SaveAuditRecordsToServer { get { return checkBoxAudit.Checked; } set { checkBoxAudit.Checked = value; } }

		[Browsable(false)] public bool SynchronizeWithServerOnStartup { get { return checkBoxSynchronize.Checked; } set { checkBoxSynchronize.Checked = value; } }

		public bool ShowPromptOperatorToRegister { get { return checkBoxRegister.Visible; } set { checkBoxRegister.Visible = value; } }

		public bool ShowSaveAuditRecordsToServer { get { return checkBoxAudit.Visible; } set { checkBoxAudit.Visible = value; } }

		public bool ShowSynchronizeWithServerOnStartup { get { return checkBoxSynchronize.Visible; } set { checkBoxSynchronize.Visible = value; } }
	}
}
