using System;
using System.Windows.Forms;
using Evsator.Application.Framework;
using log4net;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Message boxes shared by the forms and controls, whose files name no Helpers namespace.
	/// </summary>
	public static class WindowUtils
	{
		private static readonly ILog Log = LogManager.GetLogger(typeof(WindowUtils));

		/// <summary>Logs the exception and shows the message as an error.</summary>
		public static void ShowMessage(string title, string message, Exception ex, IApplicationFramework framework)
		{
			if (ex != null)
			{
				Log.Error(message, ex);
			}
			MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error);
		}

		public static void ShowInfoMessage(string title, string message)
		{
			MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}
	}

}

namespace Evsator.Applications.Verification.Helpers
{
	using System;
	using System.Windows.Forms;

	public static class NumericUpDownExtensions
	{
		/// <summary>Sets the value, held within the control's Minimum and Maximum.</summary>
		public static void SetBoundedValue(this NumericUpDown control, int value)
		{
			control.Value = Math.Max(control.Minimum, Math.Min(control.Maximum, value));
		}
	}
}
