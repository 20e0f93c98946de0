using System.Collections;
using System.Windows.Forms;

namespace Evsator.Applications.Verification
{
	/// <summary>
	/// Orders list view rows by the text of one column, case-insensitive; None keeps the order.
	/// </summary>
	public class ListViewColumnSorter : IComparer
	{
		public int SortColumn { get; set; }

		public SortOrder Order { get; set; } = SortOrder.None;

		public int Compare(object x, object y)
		{
			if (Order == SortOrder.None)
			{
				return 0;
			}
			int result = new CaseInsensitiveComparer().Compare(Text((ListViewItem) x), Text((ListViewItem) y));
			return Order == SortOrder.Ascending ? result : -result;
		}

		private string Text(ListViewItem item)
		{
			return SortColumn < item.SubItems.Count ? item.SubItems[SortColumn].Text : string.Empty;
		}
	}
}
