/*
 * A Windows Forms panel where the user picks an ADO.NET provider, types a connection string and
 * can test the pair. The provider list comes from DbProviderFactories.GetFactoryClasses and is
 * cached in _ProviderNames. The combo box shows each row's name column, while ProviderName maps
 * between the selected index and the invariant-name column. DatabaseConnectionParams builds a new
 * params object from the two inputs on every read and fills both inputs on write. The Test button
 * opens a connection through that object and reports the outcome in the result box and through the
 * TestStarted and TestCompleted events.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.Windows.Forms;

namespace Evsator.Application.Framework
{
	public class DatabaseConfigurationControl : UserControl
	{
		public delegate void TestStartedDelegate();
		public delegate void TestCompletedDelegate(bool success);

		public event TestStartedDelegate TestStarted;
		public event TestCompletedDelegate TestCompleted;

		private DataTable _ProviderNames;

		private IContainer components;

		private ComboBox _ProviderNameComboBox;
		private Label _ProviderNameLabel;
		private TextBox _TestResultTextBox;
		private Button _TestButton;
		private Label _ConnectionStringLabel;
		private TextBox _ConnectionStringTextBox;
		
		/// <summary>
		/// Combo items are added in the same order as the ProviderNames rows, so the selected index
		/// doubles as a row index, and column 2 holds the invariant name. With nothing selected the
		/// getter returns null. The setter matches on the invariant name but selects by the display
		/// name in column 0; a value that matches no row leaves the selection unchanged.
		/// </summary>
		private string	ProviderName
		{
			get
			{
				int	ndx = _ProviderNameComboBox.SelectedIndex;

				if (ndx < 0)
				{
					return null;
				}
				else
				{
					return ProviderNames.Rows[ndx][2].ToString();
				}
			}
			set
			{
				foreach (DataRow row in ProviderNames.Rows)
				{
					if (row[2].ToString().Equals(value))
					{
						_ProviderNameComboBox.SelectedItem = row[0];
					}
				}
			}
		}

		/// <summary>
		/// Loaded on first use and then reused, so the constructor and ProviderName see the same
		/// rows in the same order.
		/// </summary>
		private DataTable ProviderNames
		{
			get
			{
				if (_ProviderNames == null)
				{
					_ProviderNames = DbProviderFactories.GetFactoryClasses();
				}

				return _ProviderNames;
			}
		}

		public DatabaseConnectionParams DatabaseConnectionParams
		{
			get
			{
				return new DatabaseConnectionParams(ProviderName, _ConnectionStringTextBox.Text);
			}

			set
			{
				ProviderName = value.Provider;
				_ConnectionStringTextBox.Text = value.ConnectionString;
			}
		}

		public DatabaseConfigurationControl()
		{
			InitializeComponent();

			_ProviderNameComboBox.Items.Clear();

			foreach (DataRow dr in ProviderNames.Rows)
			{
				_ProviderNameComboBox.Items.Add(dr[0]);
			}
		}

		private void _TestButton_Click(object sender, EventArgs e)
		{
			// Inputs and the button stay disabled until the finally block, so the values under
			// test can't change mid-test.
			_ConnectionStringTextBox.Enabled = false;
			_ProviderNameComboBox.Enabled = false;
			_TestButton.Enabled = false;

			if (TestStarted != null)
			{
				TestStarted();
			}

			bool connectionSuccess = false;

			try
			{
				using (DbConnection conn = DatabaseConnectionParams.DatabaseManager.CreateConnection())
				{
					conn.Open();

					_TestResultTextBox.ForeColor = Color.Green;
					_TestResultTextBox.Text = "Connection OK";

					connectionSuccess = true;
				}
			}
			catch (Exception ex)
			{
				_TestResultTextBox.ForeColor = Color.Red;
				// Keeps only the text after the last ']': "[Driver][Server] Login failed" becomes
				// "Login failed", and a message with no ']' is kept whole because -1 + 1 is 0. An
				// empty provider or connection string makes DatabaseManager null, and the
				// resulting exception is reported here too.
				_TestResultTextBox.Text = ex.Message.Substring(ex.Message.LastIndexOf(']') + 1).Trim();
			}
			finally
			{
				// Runs on both success and failure, so the inputs come back and TestCompleted
				// fires whether or not the open threw.
				_ConnectionStringTextBox.Enabled = true;
				_ProviderNameComboBox.Enabled = true;
				_TestButton.Enabled = true;

				if (TestCompleted != null)
				{
					TestCompleted(connectionSuccess);
				}
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this._ProviderNameComboBox = new System.Windows.Forms.ComboBox();
			this._ProviderNameLabel = new System.Windows.Forms.Label();
			this._TestResultTextBox = new System.Windows.Forms.TextBox();
			this._TestButton = new System.Windows.Forms.Button();
			this._ConnectionStringLabel = new System.Windows.Forms.Label();
			this._ConnectionStringTextBox = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// _ProviderNameComboBox
			// 
			this._ProviderNameComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this._ProviderNameComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this._ProviderNameComboBox.FormattingEnabled = true;
			this._ProviderNameComboBox.Location = new System.Drawing.Point(130, 2);
			this._ProviderNameComboBox.Margin = new System.Windows.Forms.Padding(2);
			this._ProviderNameComboBox.Name = "_ProviderNameComboBox";
			this._ProviderNameComboBox.Size = new System.Drawing.Size(432, 21);
			this._ProviderNameComboBox.TabIndex = 11;
			// 
			// _ProviderNameLabel
			// 
			this._ProviderNameLabel.AutoSize = true;
			this._ProviderNameLabel.Location = new System.Drawing.Point(4, 5);
			this._ProviderNameLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
			this._ProviderNameLabel.Name = "_ProviderNameLabel";
			this._ProviderNameLabel.Size = new System.Drawing.Size(75, 13);
			this._ProviderNameLabel.TabIndex = 10;
			this._ProviderNameLabel.Text = "Provider name";
			// 
			// _TestResultTextBox
			// 
			this._TestResultTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this._TestResultTextBox.BackColor = System.Drawing.SystemColors.Control;
			this._TestResultTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this._TestResultTextBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this._TestResultTextBox.ForeColor = System.Drawing.Color.Red;
			this._TestResultTextBox.Location = new System.Drawing.Point(7, 58);
			this._TestResultTextBox.Margin = new System.Windows.Forms.Padding(2);
			this._TestResultTextBox.Name = "_TestResultTextBox";
			this._TestResultTextBox.ReadOnly = true;
			this._TestResultTextBox.Size = new System.Drawing.Size(486, 13);
			this._TestResultTextBox.TabIndex = 14;
			this._TestResultTextBox.TabStop = false;
			// 
			// _TestButton
			// 
			this._TestButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this._TestButton.Location = new System.Drawing.Point(497, 51);
			this._TestButton.Margin = new System.Windows.Forms.Padding(2);
			this._TestButton.Name = "_TestButton";
			this._TestButton.Size = new System.Drawing.Size(65, 26);
			this._TestButton.TabIndex = 15;
			this._TestButton.Text = "Test";
			this._TestButton.UseVisualStyleBackColor = true;
			this._TestButton.Click += new System.EventHandler(this._TestButton_Click);
			// 
			// _ConnectionStringLabel
			// 
			this._ConnectionStringLabel.AutoSize = true;
			this._ConnectionStringLabel.Location = new System.Drawing.Point(4, 29);
			this._ConnectionStringLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
			this._ConnectionStringLabel.Name = "_ConnectionStringLabel";
			this._ConnectionStringLabel.Size = new System.Drawing.Size(89, 13);
			this._ConnectionStringLabel.TabIndex = 12;
			this._ConnectionStringLabel.Text = "Connection string";
			// 
			// _ConnectionStringTextBox
			// 
			this._ConnectionStringTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this._ConnectionStringTextBox.Location = new System.Drawing.Point(130, 27);
			this._ConnectionStringTextBox.Margin = new System.Windows.Forms.Padding(2);
			this._ConnectionStringTextBox.Name = "_ConnectionStringTextBox";
			this._ConnectionStringTextBox.Size = new System.Drawing.Size(432, 20);
			this._ConnectionStringTextBox.TabIndex = 13;
			// 
			// DatabaseConfigurationControl
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.Controls.Add(this._ProviderNameComboBox);
			this.Controls.Add(this._ProviderNameLabel);
			this.Controls.Add(this._TestResultTextBox);
			this.Controls.Add(this._TestButton);
			this.Controls.Add(this._ConnectionStringLabel);
			this.Controls.Add(this._ConnectionStringTextBox);
			this.Name = "DatabaseConfigurationControl";
			this.Size = new System.Drawing.Size(564, 79);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
