using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// What the service imports from the PACS (access rights, credential data, credential status)
	/// and when: automatically, at a time of day, or every so many seconds or minutes. Each
	/// import box is usable only where its Can* property says the PACS and licence allow it.
	/// </summary>
	public class DataImportConfig : UserControl
	{
		private readonly CheckBox checkBoxAccessRights = new CheckBox { Text = "Import access rights", AutoSize = true };
		private readonly CheckBox checkBoxCredentialData = new CheckBox { Text = "Import credential data", AutoSize = true };
		private readonly CheckBox checkBoxCredentialStatus = new CheckBox { Text = "Import credential status", AutoSize = true };
		private readonly RadioButton radioButtonAuto = new RadioButton { Text = "Automatic schedule", AutoSize = true };
		private readonly RadioButton radioButtonTime = new RadioButton { Text = "Every day at", AutoSize = true };
		private readonly DateTimePicker dateTimePickerTime = new DateTimePicker { Format = DateTimePickerFormat.Time, ShowUpDown = true, Width = 110 };
		private readonly RadioButton radioButtonFrequency = new RadioButton { Text = "Every", AutoSize = true, Checked = true };
		private readonly NumericUpDown numericUpDownFrequency = new NumericUpDown { Minimum = 1, Maximum = 100000, Value = 60, Width = 80 };
		private readonly ComboBox comboBoxUnits = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 90 };

		public DataImportConfig()
		{
			comboBoxUnits.Items.AddRange(new object[] { FrequencyUnits.Seconds, FrequencyUnits.Minutes });
			comboBoxUnits.SelectedIndex = 1;

			var groupBox = new GroupBox { Text = "PACS Data Import", Dock = DockStyle.Fill };
			var panel = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 3, AutoSize = true };
			panel.Controls.Add(checkBoxAccessRights, 0, 0);
			panel.Controls.Add(checkBoxCredentialData, 0, 1);
			panel.Controls.Add(checkBoxCredentialStatus, 0, 2);
			panel.Controls.Add(radioButtonAuto, 0, 3);
			panel.Controls.Add(radioButtonTime, 0, 4);
			panel.Controls.Add(dateTimePickerTime, 1, 4);
			panel.Controls.Add(radioButtonFrequency, 0, 5);
			panel.Controls.Add(numericUpDownFrequency, 1, 5);
			panel.Controls.Add(comboBoxUnits, 2, 5);
			groupBox.Controls.Add(panel);
			Controls.Add(groupBox);
			MinimumSize = new Size(0, 221);
		}

		[Browsable(false)] public bool CanImportAccessRights { get { return checkBoxAccessRights.Enabled; } set { checkBoxAccessRights.Enabled = value; } }

		[Browsable(false)] public bool CanImportCredentialData { get { return checkBoxCredentialData.Enabled; } set { checkBoxCredentialData.Enabled = value; } }

		[Browsable(false)] public bool CanImportCredentialStatus { get { return checkBoxCredentialStatus.Enabled; } set { checkBoxCredentialStatus.Enabled = value; } }

		[Browsable(false)] public bool EnablePacsAccessRightImport { get { return checkBoxAccessRights.Checked; } set { checkBoxAccessRights.Checked = value; } }

		[Browsable(false)] public bool EnablePacsDataImport { get { return checkBoxCredentialData.Checked; } set { checkBoxCredentialData.Checked = value; } }

		[Browsable(false)] public bool EnablePacsCardStatusImport { get { return checkBoxCredentialStatus.Checked; } set { checkBoxCredentialStatus.Checked = value; } }

		[Browsable(false)] public bool DataImportAutoSchedule { get { return radioButtonAuto.Checked; } set { radioButtonAuto.Checked = value; } }

		[Browsable(false)] public bool DataImportUserDefinedTime { get { return radioButtonTime.Checked; } set { radioButtonTime.Checked = value; } }

		[Browsable(false)] public bool DataImportFrequency { get { return radioButtonFrequency.Checked; } set { radioButtonFrequency.Checked = value; } }

		[Browsable(false)]
		public DateTime DataImportUserDefinedTimeValue
		{
			get { return dateTimePickerTime.Value; }
			set { dateTimePickerTime.Value = value < dateTimePickerTime.MinDate ? DateTime.Today : value; }
		}

		[Browsable(false)]
		public int DataImportFrequencyValue
		{
			get { return (int) numericUpDownFrequency.Value; }
			set { numericUpDownFrequency.Value = Math.Max(numericUpDownFrequency.Minimum, Math.Min(numericUpDownFrequency.Maximum, value)); }
		}

		[Browsable(false)]
		public FrequencyUnits DataImportFrequencyUnits
		{
			get { return (FrequencyUnits) comboBoxUnits.SelectedItem; }
			set { comboBoxUnits.SelectedItem = value; }
		}
	}
}
