using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Wizard;

[assembly: AssemblyTitle("Verification Workstation Example")]
[assembly: AssemblyProduct("Verification Workstation")]
[assembly: AssemblyCompany("Example")]
[assembly: AssemblyVersion("5.6.1")]

namespace Evsator.Applications.Verification.Example
{
	/// <summary>
	/// Logs in with LoginForm, then opens the dialog picked from a plain list. A dialog's name as
	/// the first argument opens that one right after the login.
	/// </summary>
	internal static class Program
	{
		[STAThread]
		private static void Main(string[] args)
		{
			System.Windows.Forms.Application.EnableVisualStyles();
			IApplicationFramework framework = AppFramework.Init();
			var login = new LoginForm(framework);
			DialogResult loggedIn = login.ShowDialog();
			login.Dispose();
			if (loggedIn != DialogResult.OK)
			{
				return;
			}

			var dialogs = Dialogs(framework);
			var list = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
			list.Items.AddRange(dialogs.Keys.ToArray<object>());
			var main = new Form { Text = "Verification Workstation Example", ClientSize = new Size(320, 420), StartPosition = FormStartPosition.CenterScreen };
			Action open = () =>
			{
				if (list.SelectedItem == null)
				{
					return;
				}
				try
				{
					dialogs[(string) list.SelectedItem](main);
				}
				catch (Exception ex)
				{
					ExceptionForm.Show(main, "Unable to open " + list.SelectedItem, ex);
				}
			};
			list.DoubleClick += (s, e) => open();
			var button = new Button { Text = "Open", Dock = DockStyle.Bottom };
			button.Click += (s, e) => open();
			main.Controls.Add(list);
			main.Controls.Add(button);
			if (args.Length > 0 && dialogs.ContainsKey(args[0]))
			{
				main.Shown += (s, e) => { list.SelectedItem = args[0]; open(); };
			}
			System.Windows.Forms.Application.Run(main);
		}

		private static Dictionary<string, Action<Form>> Dialogs(IApplicationFramework framework)
		{
			return new Dictionary<string, Action<Form>>
			{
				{ "ServerConfiguration", owner => { using (var form = new ServerConfiguration(framework, false)) form.ShowDialog(owner); } },
				{ "ClientConfigurationForm", owner => { using (var form = new ClientConfigurationForm(framework)) form.ShowDialog(owner); } },
				{ "ClientInfoDialog", owner => { using (var form = new ClientInfoDialog(framework)) form.ShowDialog(owner); } },
				{ "LicenseForm", owner => { using (var form = new LicenseForm(framework, AppFramework.IsPacsService)) form.ShowDialog(owner); } },
				{ "ReportsForm", owner => ReportsForm.DisplayForm(framework) },
				{ "ExportAuditLogsForm", owner => { using (var form = new ExportAuditLogsForm(framework)) form.ShowDialog(owner); } },
				{ "SynchronizeDataForm", owner => { using (var form = new SynchronizeDataForm(owner, framework)) form.ShowDialog(owner); } },
				{ "SoftwareUpdateForm", owner => { using (var form = new SoftwareUpdateForm(owner, framework)) form.ShowDialog(owner); } },
				{ "ReregisterCredentialsForm", owner => { using (var form = new ReregisterCredentialsForm(framework)) form.ShowDialog(owner); } },
				{ "GenerateKeyForm", owner => { using (var form = new GenerateKeyForm()) form.ShowDialog(owner); } },
				{ "LenelDESFireOptionsForm", owner => { using (var form = new LenelDESFireOptionsForm()) form.ShowDialog(owner); } },
				{ "ChangePassword", owner => { using (var form = new ChangePassword()) form.ShowDialog(owner); } },
				{ "AboutForm", owner => { using (var form = new AboutForm()) form.ShowDialog(owner); } },
				{ "LicenseKeyDownloadForm", owner => { using (var form = new LicenseKeyDownloadForm(framework, true)) form.ShowDialog(owner); } },
				{ "Wizard: PACS Service", owner => Page(owner, new PacsServiceWizardPageControl { ApplicationFramework = framework }) },
				{ "Wizard: PACS plug-in", owner => Page(owner, new PacsWizardPageControl { ApplicationFramework = framework }) },
				{ "Wizard: Smart card reader", owner => Page(owner, new SmartCardReaderWizardPageControl { ApplicationFramework = framework }) },
				{ "Wizard: User", owner => Page(owner, new UserWizardPageControl()) },
				{ "Wizard: License", owner => Page(owner, new LicenseWizardPageControl { ApplicationFramework = framework }) },
				{ "Wizard: Next steps", owner => Page(owner, new NextStepsWizardPageControl()) },
			};
		}

		/// <summary>A wizard page on a plain form (the wizard itself is not part of the library).</summary>
		private static void Page(Form owner, UserControl page)
		{
			using (var form = new Form { Text = page.GetType().Name, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, StartPosition = FormStartPosition.CenterParent })
			{
				form.Controls.Add(page);
				form.ShowDialog(owner);
			}
		}
	}
}
