using System.Windows.Forms;
using Evsator.Applications.Verification;
using Xunit;
using static ApplicationsVerification.Tests.UiTestsHelper;

namespace ApplicationsVerification.Tests
{
	public class LoginFormTests
	{
		private static LoginForm Try(string user, string password, out System.Collections.Generic.List<string> messages)
		{
			var form = new LoginForm(Framework);
			form.Show();
			Get<TextBox>(form, "textBoxUserId").Text = user;
			Get<TextBox>(form, "textBoxPassword").Text = password;
			messages = Answering(() => Click(form, "btnOk_Click"));
			return form;
		}

		[Fact]
		public void AdminLogsInWithPasswordAndWrongPasswordIsRefused()
		{
			System.Collections.Generic.List<string> messages;
			var wrong = Try("admin", "wrong", out messages);
			Assert.NotEqual(DialogResult.OK, wrong.DialogResult);
			Assert.Contains(messages, m => m.Contains("Invalid user name or password"));
			wrong.Dispose();

			var right = Try("admin", "password", out messages);
			Assert.Equal(DialogResult.OK, right.DialogResult);
			Assert.Empty(messages);
			right.Dispose();
		}
	}
}
