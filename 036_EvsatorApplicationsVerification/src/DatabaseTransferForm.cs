using System;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Copies every table of the certificate database to another provider and connection.
	/// </summary>
	public class DatabaseTransferForm : Form
	{
		private readonly string sourceProvider;
		private readonly string sourceConnString;
		private readonly ComboBox comboBoxProviders = new ComboBox { Width = 380, DropDownStyle = ComboBoxStyle.DropDownList };
		private readonly TextBox textBoxConnString = new TextBox { Width = 380 };
		private readonly Label labelStatus = new Label { Width = 470, Height = 40 };

		public DatabaseTransferForm(string provider, string connectionString)
		{
			sourceProvider = provider;
			sourceConnString = connectionString;
			Text = "Migrate Database";
			ClientSize = new Size(490, 170);
			StartPosition = FormStartPosition.CenterParent;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;

			foreach (DataRow row in DbProviderFactories.GetFactoryClasses().Rows)
			{
				comboBoxProviders.Items.Add(row["InvariantName"].ToString());
			}
			var migrate = new Button { Text = "Migrate" };
			migrate.Click += (s, e) =>
			{
				try
				{
					Cursor = Cursors.WaitCursor;
					int tables = Transfer(comboBoxProviders.Text, textBoxConnString.Text.Trim());
					labelStatus.Text = "Migrated " + tables + " table(s).";
				}
				catch (Exception ex)
				{
					labelStatus.Text = "Migration failed: " + ex.Message;
				}
				finally
				{
					Cursor = Cursors.Default;
				}
			};
			var close = new Button { Text = "Close", DialogResult = DialogResult.OK };
			var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(6) };
			panel.Controls.AddRange(new Control[] {
				new Label { Text = "Provider:", Width = 80 }, comboBoxProviders,
				new Label { Text = "Connection:", Width = 80 }, textBoxConnString,
				labelStatus, migrate, close });
			Controls.Add(panel);
			CancelButton = close;
		}

		public bool CompletedMigration { get; private set; }

		public string DestinationProvider { get; private set; }

		public string DestinationConnString { get; private set; }

		/// <summary>
		/// Creates each source table at the destination (DatabaseManager.EnsureTableExists) and
		/// inserts its rows with parameters. Returns the number of tables.
		/// </summary>
		public int Transfer(string provider, string connectionString)
		{
			var source = new DatabaseManager(sourceProvider, sourceConnString);
			var destination = new DatabaseManager(provider, connectionString);
			int count = 0;
			using (DbConnection sourceConnection = source.CreateConnection())
			{
				sourceConnection.Open();
				var tableNames = sourceConnection.GetSchema("Tables").Rows.Cast<DataRow>()
					.Where(r => !r.Table.Columns.Contains("TABLE_TYPE") || !Convert.ToString(r["TABLE_TYPE"]).ToUpper().Contains("SYSTEM") && !Convert.ToString(r["TABLE_TYPE"]).ToUpper().Contains("VIEW"))
					.Select(r => r["TABLE_NAME"].ToString()).ToList();
				foreach (string tableName in tableNames)
				{
					var table = new DataTable(tableName);
					DbCommand select = sourceConnection.CreateCommand();
					select.CommandText = "SELECT * FROM " + tableName;
					using (DbDataReader reader = select.ExecuteReader())
					{
						table.Load(reader);
					}
					destination.EnsureTableExists(table);
					using (DbConnection destinationConnection = destination.CreateConnection())
					{
						destinationConnection.Open();
						string columns = string.Join(", ", table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
						string values = string.Join(", ", table.Columns.Cast<DataColumn>().Select((c, i) => "@p" + i));
						foreach (DataRow row in table.Rows)
						{
							DbCommand insert = destinationConnection.CreateCommand();
							insert.CommandText = destination.FixParameterizedCommand(string.Format("INSERT INTO {0} ({1}) VALUES ({2})", tableName, columns, values));
							for (int i = 0; i < table.Columns.Count; i++)
							{
								destination.AddDbParameter(insert, "p" + i, row.IsNull(i) ? null : row[i]);
							}
							insert.ExecuteNonQuery();
						}
					}
					count++;
				}
			}
			CompletedMigration = true;
			DestinationProvider = provider;
			DestinationConnString = connectionString;
			return count;
		}
	}
}
