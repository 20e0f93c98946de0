/*
 * Collects a PIN by showing a modal keypad form on the UI thread of a caller-supplied form, and
 * lets another thread close that form. Acquire switches NumLock on, runs the dialog through
 * parent.Invoke and waits for it to end. The frm field is shared so that Cancel can find the form
 * while it is open.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.InteropServices;

namespace Evsator.Application.Framework
{
	internal class KeypadDevice : IKeypadDevice
	{
		KeyPadForm frm;
		#region Numlock API's
		private const Byte VK_NUMLOCK_SCODE = 0x45;
		private const Byte KEYEVENTF_EXTENDEDKEY = 0x1;
		private const Byte KEYEVENTF_KEYUP = 0x2;
		private const Byte VK_NUMLOCK = 0x90;
		[DllImport("user32.dll")]
		private static extern void keybd_event(Byte bVk, Byte bScan, Int32 dwFlags, Int32 dwExtraInfo);
		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		static extern ushort GetKeyState(int keyCode);  
		#endregion
		#region IKeypadDevice Members

		public string Acquire(int minimumLength, int maximumLength, Form parent)
		{
			string pin = null;

			NumLockOn();

            ManualResetEvent mre = new ManualResetEvent(false);

			// Invoke runs the delegate on the parent's UI thread. The result reaches the caller
			// through the captured pin variable.
			parent.Invoke(new ThreadStart(delegate
			{
				try
				{
					using (frm = new KeyPadForm(minimumLength,maximumLength))
					{
						// Only an OK result yields the PIN. Any other way of ending the dialog
						// leaves null.
						if (frm.ShowDialog(parent) == DialogResult.OK)
							pin = frm.PIN;
					}
				}
				finally
				{
					// Clearing frm and setting the event happen on every exit from the dialog, so
					// Cancel finds no stale form.
					frm = null;
					mre.Set();
				}
			}));

			mre.WaitOne();

			return pin;
		}
		
		public void Cancel()
		{
			if (frm != null)
			{
				// Close is marshalled onto the form's own thread, which ends the modal dialog so
				// that Acquire returns.
				frm.Invoke(new ThreadStart(delegate
					{
						frm.Close();
					}));
			}
		}
		#endregion
		#region NumLock API's
		/// <summary>
		/// If NumLock is not already engaged, this method will engage it without a visual cue.
		/// </summary>
		private static void NumLockOn()
		{
			// The low bit of GetKeyState is the toggle state. A press and release are sent only
			// when NumLock is off.
			if (!IsKeyToggled(VK_NUMLOCK))
			{
				keybd_event(VK_NUMLOCK, VK_NUMLOCK_SCODE, KEYEVENTF_EXTENDEDKEY, 0);
				keybd_event(VK_NUMLOCK, VK_NUMLOCK_SCODE, KEYEVENTF_EXTENDEDKEY | KEYEVENTF_KEYUP, 0);
			}
		}

		private static bool IsKeyToggled(int nKey) { return (GetKeyState(nKey) & 1) == 1; }
		#endregion


        #region IDisposable Members

        public void Dispose()
        {
           
        }

        #endregion

    }
}
