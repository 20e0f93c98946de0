using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ApplicationsVerification.Tests
{
	/// <summary>Reaches the forms' controls and handlers, and answers the dialogs they open.</summary>
	internal static class UiTestsHelper
	{
		private static IApplicationFramework framework;

		public static IApplicationFramework Framework
		{
			get { return framework ?? (framework = AppFramework.Init()); }
		}

		public static T Get<T>(object owner, string name)
		{
			return (T) owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
		}

		public static void Click(object owner, string handler)
		{
			owner.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, new object[] { owner, EventArgs.Empty });
		}

		/// <summary>
		/// Runs the action while a timer presses the accept button (Yes, OK, Save) of every dialog
		/// that opens, unless <paramref name="answer"/> answers it; returns the texts those dialogs showed.
		/// </summary>
		public static List<string> Answering(Action action, Func<Form, bool> answer = null)
		{
			var seen = new List<string>();
			var before = new HashSet<Form>(Application.OpenForms.Cast<Form>());
			var timer = new Timer { Interval = 300 };
			timer.Tick += (s, e) =>
			{
				foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
				{
					if (before.Contains(form) || !form.Visible || !form.Modal)
					{
						continue;
					}
					if (answer != null && answer(form))
					{
						continue;
					}
					// Mono's message box draws its text itself and keeps it in a field of its own.
					var texts = All(form).Select(c => c.Text).Concat(All(form).OfType<ListBox>().SelectMany(l => l.Items.Cast<object>().Select(Convert.ToString))).Concat(form.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
						.Where(f => f.FieldType == typeof(string)).Select(f => (string) f.GetValue(form)));
					seen.Add(form.Text + ": " + string.Join(" ", texts));
					Button accept = All(form).OfType<Button>().FirstOrDefault(b => new[] { "Yes", "OK", "Save", "Ok" }.Contains(b.Text.Replace("&", "")));
					if (accept != null)
					{
						accept.PerformClick();
					}
					else
					{
						form.Close();
					}
				}
			};
			timer.Start();
			try
			{
				action();
			}
			finally
			{
				timer.Stop();
				timer.Dispose();
			}
			return seen;
		}

		/// <summary>Answers a file dialog (Mono draws its own form) with the given path.</summary>
		public static Func<Form, bool> FileDialog(string path)
		{
			// Mono's file dialog opens in the folder it last used, or on the Desktop once that folder is gone; a Save or Open
			// there in a folder that doesn't exist shows a box that no answer reaches, so its Desktop is the file's folder.
			Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", System.IO.Path.GetDirectoryName(path));
			return form =>
			{
				ComboBox fileName = All(form).OfType<ComboBox>().FirstOrDefault(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown);
				if (fileName == null)
				{
					return false;
				}
				fileName.Text = path;
				All(form).OfType<Button>().First(b => new[] { "Save", "Open" }.Contains(b.Text.Replace("&", ""))).PerformClick();
				return true;
			};
		}

		/// <summary>Lets queued window messages and timers run for the given time.</summary>
		public static void Pump(int milliseconds)
		{
			var end = DateTime.Now.AddMilliseconds(milliseconds);
			while (DateTime.Now < end)
			{
				Application.DoEvents();
				System.Threading.Thread.Sleep(20);
			}
		}

		private static IEnumerable<Control> All(Control parent)
		{
			foreach (Control child in parent.Controls)
			{
				yield return child;
				foreach (Control grandChild in All(child))
				{
					yield return grandChild;
				}
			}
		}
	}
}
