/*
 * Edits three 16-digit hex key segments, each entered twice for confirmation, and hands them back
 * as an ILenelDESFireOptions. Setting LenelDESFireOptions fills both boxes of each pair; every
 * text change reruns UpdateComponents, which validates all six boxes with IsKeyOkay, enables rows
 * in sequence, shows okay or error icons, and gates the OK button. OK then compares each key with
 * its confirmation case-insensitively before closing with DialogResult.OK.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using Evsator.Applications.Verification.Properties;
using Evsator.Application.Framework;
using Evsator.Commons;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// The Peripherals! Manage Contactless Reader Settings! Lenel-DESFire Options Form!
	/// </summary>
	public partial class LenelDESFireOptionsForm : Form
	{
		/// <summary>
		/// The form's constructor.
		/// </summary>
		public LenelDESFireOptionsForm()
		{
			InitializeComponent();
		}

		/// <summary>
		/// An <see cref="ILenelDESFireOptions"/> instance.
		/// </summary>
		public ILenelDESFireOptions LenelDESFireOptions
		{
			get
			{
				// A fresh options object is built on every read, from the three key boxes only;
				// the confirmation boxes are never read here.
				ILenelDESFireOptions lenelDESFireOptions = new DefaultLenelDESFireOptions();

				lenelDESFireOptions.SegmentOne = Utilities.ParseHexString(textBoxKey1.Text);
				lenelDESFireOptions.SegmentTwo = Utilities.ParseHexString(textBoxKey2.Text);
				lenelDESFireOptions.SegmentThree = Utilities.ParseHexString(textBoxKey3.Text);
				return lenelDESFireOptions;
			}
			set
			{
				var keyI = string.Empty;
				var keyII = string.Empty;
				var keyIII = string.Empty;

				// A null value or an empty segment leaves that pair of boxes empty.
				if ( value != null && value.SegmentOne.Length != 0 )
				{
					// Colons are stripped so the text fits the 16-character, digits-only boxes.
					keyI = Utilities.ToHexString(value.SegmentOne).Replace(":", "");
				}
				if ( value != null && value.SegmentTwo.Length != 0 )
				{
					keyII = Utilities.ToHexString(value.SegmentTwo).Replace(":", "");
				}
				if ( value != null && value.SegmentThree.Length != 0 )
				{
					keyIII = Utilities.ToHexString(value.SegmentThree).Replace(":", "");
				}
				// Each key box is set before its confirmation box, because changing a key box
				// clears its confirmation; the reverse order would leave every confirmation empty.
				textBoxKey1.Text = keyI;
				textBoxVerifyKey1.Text = keyI;
				textBoxKey2.Text = keyII;
				textBoxVerifyKey2.Text = keyII;
				textBoxKey3.Text = keyIII;
				textBoxVerifyKey3.Text = keyIII;

				// When the setter runs off the UI thread, the refresh is marshalled onto the
				// form's thread.
				if ( InvokeRequired )
				{
					Invoke(new UpdateComponentsDelegate(UpdateComponents));
				}
				else
				{
					UpdateComponents();
				}
			}
		}
		/// <summary>
		/// Signature used by Invoke in the LenelDESFireOptions setter.
		/// </summary>
		private delegate void UpdateComponentsDelegate();
		#region Event Handlers

		private void textBoxKeyI_TextChanged(object sender, EventArgs e)
		{
			// Editing a key discards its confirmation, so the key must be retyped before OK is
			// enabled again; clearing it also fires its own handler.
			textBoxVerifyKey1.Text = string.Empty;
			UpdateComponents();
		}

		private void textBoxVerifyKeyI_TextChanged(object sender, EventArgs e)
		{
			UpdateComponents();
		}

		private void textBoxKeyII_TextChanged(object sender, EventArgs e)
		{
			textBoxVerifyKey2.Text = string.Empty;
			UpdateComponents();
		}

		private void textBoxVerifyKeyII_TextChanged(object sender, EventArgs e)
		{
			UpdateComponents();
		}

		private void textBoxKeyIII_TextChanged(object sender, EventArgs e)
		{
			textBoxVerifyKey3.Text = string.Empty;
			UpdateComponents();
		}

		private void textBoxVerifyKeyIII_TextChanged(object sender, EventArgs e)
		{
			UpdateComponents();
		}

		private void buttonOkay_Click(object sender, EventArgs e)
		{
			// Upper-casing makes the comparison case-insensitive, so "ab" matches "AB".
			var keyI = textBoxKey1.Text.ToUpper();
			var verifyKeyI = textBoxVerifyKey1.Text.ToUpper();
			var keyII = textBoxKey2.Text.ToUpper();
			var verifyKeyII = textBoxVerifyKey2.Text.ToUpper();
			var keyIII = textBoxKey3.Text.ToUpper();
			var verifyKeyIII = textBoxVerifyKey3.Text.ToUpper();

			if ( keyI.Equals(verifyKeyI) == false )
			{
				// The first mismatch found is reported and the dialog stays open; later pairs are
				// not checked.
				MessageBox.Show("The value entered in the Key I field does not match the value entered in the Verify Key I field.", "Key Entry Mismatch", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			if ( keyII.Equals(verifyKeyII) == false )
			{
				MessageBox.Show("The value entered in the Key II field does not match the value entered in the Verify Key II field.", "Key Entry Mismatch", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			if ( keyIII.Equals(verifyKeyIII) == false )
			{
				MessageBox.Show("The value entered in the Key III field does not match the value entered in the Verify Key III field.", "Key Entry Mismatch", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			DialogResult = DialogResult.OK;
			Close();
		}

		private void LenelDESFireOptionsForm_Load(object sender, EventArgs e)
		{
			// Help files are looked up under the application's online help path; the topic keyword
			// is set in the designer.
			helpProvider.HelpNamespace = AppFramework.OnlineHelpPath;
		}

		#endregion
		#region Static Methods

		private static bool IsKeyOkay(string key)
		{
			// Null is treated as empty, which fails the length test.
			key = (key ?? string.Empty).ToUpper();

			// A key is valid only if it has exactly 16 characters and each is a hex digit;
			// "0123456789abcdef" passes after upper-casing, while "12345" fails on length.
			var okay = key.Length == 16;
			foreach ( var c in key )
			{
				if ( "0123456789ABCDEF".IndexOf(c) == -1 )
				{
					okay = false;
				}
			}
			return okay;
		}

		#endregion
		#region Methods

		private void UpdateComponents()
		{
			var keyI = IsKeyOkay(textBoxKey1.Text);
			var verifyKeyI = IsKeyOkay(textBoxVerifyKey1.Text);
			var keyII = IsKeyOkay(textBoxKey2.Text);
			var verifyKeyII = IsKeyOkay(textBoxVerifyKey2.Text);
			var keyIII = IsKeyOkay(textBoxKey3.Text);
			var verifyKeyIII = IsKeyOkay(textBoxVerifyKey3.Text);

			// Only enable stuff as approrpriate.
			textBoxKey1.Enabled = labelKey1.Enabled = true;
			textBoxVerifyKey1.Enabled = labelVerifyKey1.Enabled = true;
			// The second pair is enabled only once the first confirmation is a valid key, and the
			// third pair only once both earlier confirmations are.
			textBoxKey2.Enabled = labelKey2.Enabled = verifyKeyI;
			textBoxVerifyKey2.Enabled = labelVerifyKey2.Enabled = verifyKeyI;
			textBoxKey3.Enabled = labelKey3.Enabled = verifyKeyI && verifyKeyII;
			textBoxVerifyKey3.Enabled = labelVerifyKey3.Enabled = verifyKeyI && verifyKeyII;

			// Only display pictures if appropriate.
			pictureBoxKey1.Image = pictureBoxVerifyKey1.Image = pictureBoxKey2.Image = pictureBoxVerifyKey2.Image = pictureBoxKey3.Image = pictureBoxVerifyKey3.Image = null;
			// All icons are cleared first, so a confirmation icon appears only while its key is
			// valid and the second and third rows show nothing while their key box is empty.
			pictureBoxKey1.Image = keyI ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
			if ( keyI == true )
			{
				pictureBoxVerifyKey1.Image = verifyKeyI ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
			}
			if ( textBoxKey2.Text.Length != 0 )
			{
				pictureBoxKey2.Image = keyII ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
				if ( keyII == true )
				{
					pictureBoxVerifyKey2.Image = verifyKeyII ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
				}
			}
			if ( textBoxKey3.Text.Length != 0 )
			{
				pictureBoxKey3.Image = keyIII ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
				if ( keyIII == true )
				{
					pictureBoxVerifyKey3.Image = verifyKeyIII ? Resources.Key_Okay_16x16 : Resources.Key_Error_16x16;
				}
			}
			// The second and third keys are optional: an empty key box satisfies its pair, while a
			// non-empty one needs both key and confirmation valid.
			okButton.Enabled = keyI && verifyKeyI && (textBoxKey2.Text.Length == 0 || keyII) && (textBoxKey2.Text.Length == 0 || verifyKeyII) && (textBoxKey3.Text.Length == 0 || keyIII) && (textBoxKey3.Text.Length == 0 || verifyKeyIII);
		}

		#endregion
	}
}
