/*
 * Shows a login dialog that can sign an operator in three ways: by single sign-on with the current
 * Windows account, by a background fingerprint capture matched against every configured user's
 * templates, or by a typed user ID and password. The SSO and fingerprint paths run on worker
 * threads and reach the form only through Invoke. The flags _manualLogin and _closing, and the
 * event mre, are shared between those threads and the UI thread. When saved logins are allowed,
 * the user ID and a TripleDES-encrypted password are written to Settings on a successful close and
 * read back on the next load.
 */
using System;
using System.Threading;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using log4net;
using System.Security.Principal;
using System.IO;

namespace Evsator.Applications.Verification
{
	public partial class LoginForm : Form
	{
		 public const int MIN_PASSWORD_LENGTH = 8;
		 public const int MIN_USER_ID_LENGTH = 2;
		 public const int MAX_LOGIN_ATTEMPTS = 3;

		 private static readonly ILog log = LogManager.GetLogger(typeof(LoginForm));

		 private string _newPassword;

		 /// <summary>
		 /// Count of failed typed logins, kept for the life of the form.
		 /// </summary>
		 private int _attempts;
		 private readonly IApplicationFramework _framework;
		 private readonly Form _loadingForm;
		 /// <summary>
		 /// Set on the UI thread by a Shift key press and polled by the SSO wait thread, so it is
		 /// declared volatile.
		 /// </summary>
		 private volatile bool _manualLogin;
		 // Placeholder key.
		 private readonly byte[] _key = new byte[] { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f, 0x10, 0x11, 0x12, 0x13, 0x14, 0x15, 0x16, 0x17, 0x18 };
		 private bool _closing;
		 /// <summary>
		 /// Starts signalled so that closing does not wait when no fingerprint thread was started;
		 /// FingerprintLogin resets it while it runs.
		 /// </summary>
		 private readonly ManualResetEvent mre = new ManualResetEvent(true);

		 public LoginForm(IApplicationFramework framework)
			  : this(framework, null)
		 {
		 }

		 public LoginForm(IApplicationFramework framework, Form loadingForm)
		 {
			  _framework = framework;
			  _loadingForm = loadingForm;
			  InitializeComponent();
			  helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
			  // Applies the length rule once at startup, so Login and the change-password link
			  // begin disabled.
			  OnChange(null, null);
		 }

		 public bool FingerprintEnrollment
		 {
			  get { return checkBoxFingerprintEnrollment.Checked; }
		 }

		 private static bool AllowSavedLogins
		 {
			  get
			  {
					// Dropping this file into the application directory switches saved logins on
					// in Settings and then deletes the file; if the delete fails, the setting is
					// simply set again on the next read.
					string lockFile = Path.Combine(AppFramework.ApplicationDirectory, "allowsavedlogins");
					if (File.Exists(lockFile))
					{
						 Settings.Default["allowsavedlogins"] = true;
						 try
						 {
							  File.Delete(lockFile);
						 }
						 catch (IOException)
						 {
							  // Do nothing.
						 }
						 catch (UnauthorizedAccessException)
						 {
							  // Do nothing
						 }
					}

					return Settings.Default.GetBool("allowsavedlogins");
			  }
		 }

		 [DllImport("Shell32", CharSet = CharSet.Auto)]
		 private static extern int ExtractIconEx(string lpszFile, int nIconIndex, IntPtr[] phIconLarge, IntPtr[] phIconSmall, int nIcons);

		 [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		 private static extern int DestroyIcon(IntPtr hIcon);

		 private delegate void SetStatusTextDelegate(string status);

		 private void SetStatusText(string status)
		 {
			  // Worker threads call this, so the label update is marshalled to the UI thread; an
			  // ObjectDisposedException is swallowed when the form has already gone.
			  if (InvokeRequired)
			  {
					try
					{
						 Invoke(new SetStatusTextDelegate(SetStatusText), new object[] { status });
					}
					catch (ObjectDisposedException)
					{
					}
			  }
			  else
			  {
					toolStripStatusLabel.Text = status;
			  }
		 }

		 private void LoginForm_Load(object sender, EventArgs e)
		 {
			  try
			  {
					Text = AppFramework.ApplicationProduct + " Login";

					if (_framework.Configuration == null)
					{
						 // The finally block below still closes the loading form before this
						 // exception propagates.
						 throw new Exception("Could not load configuration data.");
					}

					if (AppFramework.IsPacsService)
					{
						 Text = "PACS Service Administration Login";
						 checkBoxFingerprintEnrollment.Visible = false;
					}

					IntPtr[] phIconSmall = { IntPtr.Zero };
					IntPtr[] phIconLarge = { IntPtr.Zero };
					try
					{
						 int ret = ExtractIconEx(AppFramework.MainAssembly.Location, 0, phIconLarge, phIconSmall, 1);
						 if (ret > 0 && phIconLarge[0] != IntPtr.Zero)
						 {
							  // The icon is cloned so it survives the DestroyIcon calls in the
							  // finally block, which free the extracted handles.
							  Icon = (Icon) Icon.FromHandle(phIconLarge[0]).Clone();
						 }
					}
					catch (DllNotFoundException)
					{
						 // No shell32 (Mono on Linux): the form keeps its own icon.
					}
					finally
					{
						 foreach (IntPtr ptr in phIconLarge)
						 {
							  if (ptr != IntPtr.Zero)
							  {
									DestroyIcon(ptr);
							  }
						 }

						 foreach (IntPtr ptr in phIconSmall)
						 {
							  if (ptr != IntPtr.Zero)
							  {
									DestroyIcon(ptr);
							  }
						 }
					}

					// Try SSO login.
					WindowsIdentity wid = WindowsIdentity.GetCurrent();
					// When SSO succeeds, a thread waits up to 1500 ms, polling every 20 ms for
					// Shift, then accepts the login on the UI thread. The return skips fingerprint
					// capture and saved-login fill.
					if (wid != null && _framework.LoginSso(wid.Name))
					{
						 ToggleControls(false);
						 SetStatusText("Peforming SSO login, press shift to cancel");
						 new Thread(() =>
						 {
							  DateTime dt = DateTime.Now;
							  while ((DateTime.Now - dt).TotalMilliseconds < 1500 && !_manualLogin)
							  {
									Thread.Sleep(20);
							  }
							  this.Invoke((MethodInvoker) (() =>
																		  {
																				if (!_manualLogin)
																				{
																					 DialogResult = DialogResult.OK;
																					 Close();
																				}
																				else
																				{
																					 ToggleControls(true);
																					 SetStatusText("");
																					 // ToggleControls(true) enables Login
																					 // unconditionally, so the length rule is applied
																					 // again here.
																					 OnChange(null, EventArgs.Empty);
																					 textBoxUserId.Focus();
																				}
																		  }));
						 }).Start();
						 return;
					}

					// Start capture, if enabled.
					checkBoxFingerprintEnrollment.Enabled = ((AppFramework.IsOmniCheck && ((_framework.Configuration.TwicMode == 3 || _framework.Configuration.TwicMode == 4) || (_framework.Configuration.TwicMode == 5 && _framework.Configuration.VerifyFingerprintImage))) || (!AppFramework.IsOmniCheck && _framework.Configuration.VerifyFingerprintImage)) && _framework.CaptureController.IsConfigured;
					if (!AppFramework.IsPacsService && checkBoxFingerprintEnrollment.Enabled)
					{
						 // The same enabled state also decides whether fingerprint logon is
						 // attempted.
						 new Thread(FingerprintLogin).Start();
					}

					if (AllowSavedLogins)
					{
						 textBoxUserId.Text = Settings.Default.GetString("Login.User");
						 string str = Settings.Default.GetString("Login.PasswordEncrypt");
						 if (!string.IsNullOrEmpty(str))
						 {
							  try
							  {
									var tdes = new TripleDESCryptoServiceProvider();
									tdes.Key = _key;
									tdes.Mode = CipherMode.ECB;
									byte[] buffer = Convert.FromBase64String(str);
									// Reverses the encryption done in LoginForm_Closing with the
									// same key and mode; a CryptographicException leaves the
									// password box empty.
									byte[] data = tdes.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length);
									textBoxPassword.Text = Encoding.UTF8.GetString(data, 0, data.Length);
							  }
							  catch (CryptographicException)
							  {
									// ignore
							  }
						 }
						 OnChange(null, EventArgs.Empty);
					}
			  }
			  finally
			  {
					if (_loadingForm != null)
					{
						 _loadingForm.Close();
					}
			  }
		 }

		 private void LoginForm_Closing(object sender, CancelEventArgs e)
		 {
			  _closing = true;

			  // Stop capture.
			  if (_framework.CaptureController.IsConfigured)
			  {
					// Stop is retried every 500 ms until FingerprintLogin signals mre, so the
					// capture thread has left its loop before the form is gone.
					do
					{
						 try
						 {
							  _framework.CaptureController.Stop();
						 }
						 catch (Exception ex)
						 {
							  log.ErrorFormat("Error stopping fingerprint capture: {0}", ex.Message);
						 }
						 // The capture loop may be waiting in SetStatusText's Invoke on this thread.
						 System.Windows.Forms.Application.DoEvents();
					} while (!mre.WaitOne(500, false));

					CurrentPlatform.Platform.SelectSmartCard();
			  }

			  // Saves the new password when one was set through the change-password link,
			  // otherwise the typed password, untrimmed.
			  if (DialogResult == DialogResult.OK && AllowSavedLogins)
			  {
					Settings.Default["Login.User"] = textBoxUserId.Text.Trim();
					var tdes = new TripleDESCryptoServiceProvider();
					tdes.Key = _key;
					tdes.Mode = CipherMode.ECB;
					byte[] passwordData = Encoding.UTF8.GetBytes(!string.IsNullOrEmpty(_newPassword) ? _newPassword : textBoxPassword.Text);
					byte[] passwordEncrypt = tdes.CreateEncryptor().TransformFinalBlock(passwordData, 0, passwordData.Length);
					Settings.Default["Login.PasswordEncrypt"] = Convert.ToBase64String(passwordEncrypt);
			  }
		 }

		 public string UserId
		 {
			  get { return textBoxUserId.Text; }
		 }

		 public string Password
		 {
			  get { return textBoxPassword.Text; }
		 }

		 public string NewPassword
		 {
			  get { return _newPassword; }
		 }

		 private void OnChange(object sender, EventArgs e)
		 {
			  // Both lengths are checked after trimming; for example, a user ID of " ab " counts
			  // as 2 and passes, while a 9-character password with one trailing space counts as 8
			  // and passes.
			  btnOk.Enabled = textBoxPassword.Text.Trim().Length >= MIN_PASSWORD_LENGTH && textBoxUserId.Text.Trim().Length >= MIN_USER_ID_LENGTH;
			  linkLabelNewPassword.Enabled = btnOk.Enabled;
		 }

		 private void linkLabelNewPassword_Click(object sender, EventArgs e)
		 {
			  ChangePassword frm = new ChangePassword();
			  if (frm.ShowDialog() == DialogResult.OK)
			  {
					// A new password is used only if the current password entered in the dialog
					// matches the typed one; otherwise the flag makes a successful login report
					// that the change was not made.
					if (frm.Password == textBoxPassword.Text.Trim())
					{
						 _newPassword = frm.NewPassword;
					}
					else
					{
						 _newPassword = string.Empty;
						 _showUnableToChangePwd = true;
					}

					// Submits the login at once, carrying the new password.
					btnOk_Click(sender, e);
			  }
			  else
			  {
					_newPassword = string.Empty;
			  }
			  frm.Dispose();
		 }

		 private bool _showUnableToChangePwd;

		 private void btnOk_Click(object sender, EventArgs e)
		 {
			  ToggleControls(false);
			  // Repaints the disabled controls before the blocking Login call on the UI thread.
			  Update();

			  try
			  {
					if (_framework.Login(textBoxUserId.Text.Trim(), textBoxPassword.Text.Trim(), NewPassword))
					{
						 if (_showUnableToChangePwd)
						 {
							  MessageBox.Show("You have been successfully logged in but your password could not be changed as specified", AppFramework.ApplicationProduct + " Login");
						 }

						 DialogResult = DialogResult.OK;
						 _showUnableToChangePwd = false;
					}
					else
					{
						 log.WarnFormat("Unable to login as user '{0}'.", textBoxUserId.Text.Trim());
						 // The counter is checked after incrementing, so the first three failures
						 // show a retry message and the fourth cancels the dialog.
						 if (++_attempts > MAX_LOGIN_ATTEMPTS)
						 {
							  MessageBox.Show("Invalid user name or password. Maximum number of login attempts reached.", AppFramework.ApplicationProduct + " Login", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
							  DialogResult = DialogResult.Cancel;
						 }
						 else
						 {
							  _newPassword = string.Empty;
							  _showUnableToChangePwd = false;
							  MessageBox.Show("Invalid user name or password", AppFramework.ApplicationProduct + " Login");
						 }
					}
			  }
			  catch (Exception ex)
			  {
					WindowUtils.ShowMessage("Initialization Error", "Unable to initialize the application: " + ex.Message, ex, _framework);
					// Any exception from Login ends the whole application, not only this dialog.
					System.Windows.Forms.Application.Exit();
			  }

			  ToggleControls(true);
		 }

		 private void ToggleControls(bool enable)
		 {
			  textBoxPassword.Enabled = enable;
			  textBoxUserId.Enabled = enable;
			  btnOk.Enabled = enable;
			  btnCancel.Enabled = enable;
			  linkLabelNewPassword.Enabled = enable;
			  checkBoxFingerprintEnrollment.Enabled = enable;
		 }

		 private void FingerprintLogin()
		 {
			  mre.Reset();
			  try
			  {
					SetStatusText("Present finger to use fingerprint logon");
					// ReSharper disable ConvertToConstant.Local
					bool attemptRawAfterGRFailure = false;
					// ReSharper restore ConvertToConstant.Local
					while (!_closing)
					{
						 // Blocks until a right thumb is captured; an exception here, such as one
						 // raised when Stop is called during closing, ends the loop through the
						 // outer catch.
						 byte[] image = _framework.CaptureController.Acquire(new[] { FingerTypes.AnyRightThumb }, attemptRawAfterGRFailure);
						 if (!_closing)
						 {
							  SetStatusText("Fingerprint captured, searching for matching operator...");
						 }

						 foreach (IUser user in _framework.Configuration.Users)
						 {
							  if (_closing)
							  {
									break;
							  }

							  if (user.Fingerprints != null && user.Fingerprints.Count > 0)
							  {
									ICardholderCredentials fingerprintCredential = new CardholderCredentials();
									foreach (byte[] template in user.Fingerprints)
									{
										 fingerprintCredential.FingerprintTemplates.Add(template);
									}
									try
									{
										 // The empty catch below treats
										 // NonMatchVerificationException as a non-match, so the
										 // next user is tried.
										 _framework.VerificationController.Authenticate(fingerprintCredential, image, new AuditSession());
										 if (!_closing)
										 {
											  // Signalled before Close is invoked, because that
											  // Invoke runs LoginForm_Closing, which waits on mre
											  // while this thread is blocked inside Invoke.
											  mre.Set();
											  SetStatusText(string.Format("Matched operator {0}, logging on", user.UserId));
											  if (!_framework.Login(user.UserId, user.Password, null))
											  {
												   log.WarnFormat("Unable to login as user '{0}'.", user.UserId);
												   // After a failed login the loop goes back to
												   // capturing a new finger.
												   mre.Reset();
												   break;
											  }
											  Invoke(new ThreadStart(() => { ToggleControls(false); }));
											  // Leaves the matched-operator status visible briefly
											  // before closing.
											  Thread.Sleep(500);
											  Invoke(new ThreadStart(() =>
																		  {
																				DialogResult = DialogResult.OK;
																				Close();
																		  }));
											  break;
										 }
									}
									catch (NonMatchVerificationException)
									{
									}
							  }
						 }

						 if (!_closing)
						 {
							  SetStatusText("Could not find match, present finger to try again");
						 }
					}
			  }
			  catch (Exception ex)
			  {
					if (!_closing)
					{
						 log.ErrorFormat("Failed to perform fingerprint logon: {0}", ex.Message);
						 SetStatusText("Failed to perform fingerprint logon: " + ex.Message);
					}
			  }

			  // Always signalled on exit so that LoginForm_Closing can finish.
			  mre.Set();
		 }

		 private void LoginForm_KeyDown(object sender, KeyEventArgs e)
		 {
			  if (e.Shift)
			  {
					_manualLogin = true;
			  }
		 }
	}
}
