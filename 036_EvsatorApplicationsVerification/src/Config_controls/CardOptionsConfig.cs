using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// The card types the workstation reads (checked = enabled) and the Lenel DESFire keys.
	/// </summary>
	public class CardOptionsConfig : UserControl
	{
		private readonly CheckedListBox checkedListBoxCardTypes = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true };
		private ICardOptions cardOptions = new DefaultCardOptions();
		private ILenelDESFireOptions lenelDESFireOptions;

		public CardOptionsConfig()
		{
			var groupBox = new GroupBox { Text = "Card Types", Dock = DockStyle.Fill };
			var buttonLenel = new Button { Text = "Lenel DESFire Options...", AutoSize = true, Dock = DockStyle.Bottom };
			buttonLenel.Click += (s, e) =>
			{
				using (var form = new LenelDESFireOptionsForm { LenelDESFireOptions = lenelDESFireOptions })
				{
					if (form.ShowDialog(this) == DialogResult.OK)
					{
						lenelDESFireOptions = form.LenelDESFireOptions;
					}
				}
			};
			groupBox.Controls.Add(checkedListBoxCardTypes);
			groupBox.Controls.Add(buttonLenel);
			Controls.Add(groupBox);
		}

		/// <summary>Reading gives new options with the list's states and the keys last accepted.</summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ICardOptions CardOptions
		{
			get
			{
				var options = new DefaultCardOptions(cardOptions);
				var elements = new List<ICardOptionsElement>();
				for (int i = 0; i < checkedListBoxCardTypes.Items.Count; i++)
				{
					elements.Add(new DefaultCardOptionsElement((string) checkedListBoxCardTypes.Items[i], !checkedListBoxCardTypes.GetItemChecked(i)));
				}
				options.Elements = elements;
				options.LenelDESFireOptions = lenelDESFireOptions;
				return options;
			}
			set
			{
				cardOptions = value ?? new DefaultCardOptions();
				lenelDESFireOptions = cardOptions.LenelDESFireOptions;
				checkedListBoxCardTypes.Items.Clear();
				foreach (ICardOptionsElement element in cardOptions.Elements)
				{
					checkedListBoxCardTypes.Items.Add(element.CardType, !element.IsDisabled);
				}
			}
		}
	}
}
