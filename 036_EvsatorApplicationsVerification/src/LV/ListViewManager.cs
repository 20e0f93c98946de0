/*
 * Keeps a WinForms ListView in step with a list of arbitrary objects by comparing that list with
 * the one seen on the previous refresh. Each RefreshListViewItems call removes rows for vanished
 * objects and adds rows for new ones, sorting if any were added. It then re-checks only the rows
 * on screen for changed texts, image keys, tooltips and stripe colours. The RetrieveItemName event
 * supplies the key under which each row and its last-shown values are cached, and
 * RetrieveItemProperties supplies column texts keyed by header text. BeginUpdate is called only on
 * the first real change, and EndUpdate is called once at the end.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.LV
{
	public class ListViewManager
	{
		public ListView ListView { get; private set; }

		public ListViewManager(ListView listView)
		{
			ListView = listView;
		}

		/// <summary>
		/// Holds the ItemList contents from the end of the last refresh that completed; objects are
		/// matched against it with their Equals.
		/// </summary>
		protected List<object> LastItemList { get; set; }

		/// <summary>
		/// Rows are keyed by the name from RetrieveItemName, not by the object, so two objects that
		/// share a name cannot both be held.
		/// </summary>
		protected Dictionary<object, ListViewItem> ListViewItemCache { get; set; }

		public List<object> ItemList { get; set; }

		/// <summary>
		/// Stores the last-shown texts per name, keyed by column header text plus the reserved keys
		/// _BACK_COLOR, _IMAGE_KEY and _TOOLTIP.
		/// </summary>
		protected Dictionary<object, Dictionary<string, string>> ItemPropertiesCache { get; set; }

		/// <summary>
		/// This is true from the first BeginUpdate in a refresh until the EndUpdate in its finally
		/// block.
		/// </summary>
		public bool UpdateBegun { get; private set; }

		public void RefreshListViewItems()
		{
			try
			{
				// The collections are created lazily, so a refresh works even if a caller never
				// set them.
				if (LastItemList == null)
				{
					LastItemList = new List<object>();
				}
				if (ListViewItemCache == null)
				{
					ListViewItemCache = new Dictionary<object, ListViewItem>();
				}
				if (ItemList == null)
				{
					ItemList = new List<object>();
				}
				if (ItemPropertiesCache == null)
				{
					ItemPropertiesCache = new Dictionary<object, Dictionary<string, string>>();
				}
				// Removed
				var removed = LastItemList.Where(e => !ItemList.Contains(e)).ToList();
				RefreshListViewItemsDoItemsRemoved(removed);
				// Added
				var added = ItemList.Where(e => !LastItemList.Contains(e)).ToList();
				if (RefreshListViewItemsDoItemsAdded(added))
				{
					ListView.Sort();
				}
				// Updated
				RefreshListViewItemsDoItemsUpdated();
				// This holds a copy of ItemList, so if a caller edits that list in place and calls
				// again, the additions and removals are still found.
				LastItemList = new List<object>(ItemList);
			}
			finally
			{
				// This runs even when a step throws, so the ListView is not left in update mode.
				// In that case LastItemList is not replaced, and the next call compares against
				// the old list again.
				if (UpdateBegun)
				{
					ListView.EndUpdate();
					UpdateBegun = false;
				}
			}
		}

		protected bool RefreshListViewItemsDoItemsAdded(ICollection<object> added)
		{
			if (added == null)
			{
				return false;
			}
			if (added.Count == 0)
			{
				return false;
			}
			// Build Items
			foreach (var item in added)
			{
				// Retrieve item properties
				var retrieveItemPropertiesEventArgs = new RetrieveItemPropertiesEventArgs(item);
				OnRetrieveItemProperties(retrieveItemPropertiesEventArgs);
				var itemProperties = retrieveItemPropertiesEventArgs.ItemProperties;
				string itemKey;
				// The first column shows the value whose key equals the first header's text, or an
				// empty string when the handler supplied none.
				if (!itemProperties.TryGetValue(ListView.Columns[0].Text, out itemKey))
				{
					itemKey = string.Empty;
				}
				// Stripes follow the row count at the moment of adding: with 4 rows present the
				// new row is White, and with 5 rows present it is MintCream.
				var backColor = ListView.Items.Count % 2 == 0 ? Color.White : Color.MintCream;
				var listViewItem = new ListViewItem(itemKey) { BackColor = backColor, ImageKey = retrieveItemPropertiesEventArgs.ItemImageKey, Tag = item, ToolTipText = retrieveItemPropertiesEventArgs.ItemToolTip };
				foreach (ColumnHeader columnHeader in ListView.Columns)
				{
					// The first column is skipped here, and so is any other column whose header
					// text equals it, because that value is already the item text.
					if (columnHeader.Text == ListView.Columns[0].Text)
					{
						continue;
					}
					listViewItem.SubItems.Add(itemProperties.ContainsKey(columnHeader.Text) ? itemProperties[columnHeader.Text] : string.Empty);
				}
				// Retrieve item name
				var retrieveItemNameEventArgs = new RetrieveItemNameEventArgs(item);
				OnRetrieveItemName(retrieveItemNameEventArgs);
				var itemName = retrieveItemNameEventArgs.ItemName;
				// Store item information
				itemProperties["_BACK_COLOR"] = backColor.Name;
				itemProperties["_IMAGE_KEY"] = retrieveItemPropertiesEventArgs.ItemImageKey;
				itemProperties["_TOOLTIP"] = retrieveItemPropertiesEventArgs.ItemToolTip;
				// If the name is already cached, Add throws and the ListView item is not added.
				ItemPropertiesCache.Add(itemName, itemProperties);
				ListViewItemCache.Add(itemName, listViewItem);
				// BeginUpdate is deferred until a change actually happens, so a refresh with
				// nothing to do never suspends redrawing.
				if (!UpdateBegun)
				{
					ListView.BeginUpdate();
					UpdateBegun = true;
				}
				// Add ListView item
				ListView.Items.Add(listViewItem);
			}
			return true;
		}

		protected void RefreshListViewItemsDoItemsRemoved(IEnumerable<object> removed)
		{
			if (removed == null)
			{
				return;
			}
			foreach (var item in removed)
			{
				// Retrieve item name
				var retrieveItemNameEventArgs = new RetrieveItemNameEventArgs(item);
				OnRetrieveItemName(retrieveItemNameEventArgs);
				var itemName = retrieveItemNameEventArgs.ItemName;
				// Get ListView item
				var listViewItem = ListViewItemCache.ContainsKey(itemName) ? ListViewItemCache[itemName] : null;
				if (listViewItem != null)
				{
					ListViewItemCache.Remove(itemName);
					ItemPropertiesCache.Remove(itemName);
					if (!UpdateBegun)
					{
						ListView.BeginUpdate();
						UpdateBegun = true;
					}
					listViewItem.Remove();
				}
			}
		}

		protected void RefreshListViewItemsDoItemsUpdated()
		{
			// Only rows from the top visible item down to the item under a point just inside the
			// bottom-left corner are compared. When no item is at that point, the range runs to
			// the last item. An empty list gives the range 0 to -1, so the loop does not run.
			var topItem = ListView.TopItem;
			var firstIndex = topItem != null ? topItem.Index : 0;
			var lastIndex = 0;
			var rectangle = ListView.ClientRectangle;
			var bottomItem = ListView.GetItemAt(rectangle.X + 6, rectangle.Bottom - 10);
			lastIndex = bottomItem != null ? bottomItem.Index : ListView.Items.Count - 1;
			for (var index = firstIndex; index <= lastIndex; index++)
			{
				var item = ListView.Items[index].Tag;
				// Retrieve item name
				var retrieveItemNameEventArgs = new RetrieveItemNameEventArgs(item);
				OnRetrieveItemName(retrieveItemNameEventArgs);
				var itemName = retrieveItemNameEventArgs.ItemName;
				// Retrieve item properties
				var retrieveItemPropertiesEventArgs = new RetrieveItemPropertiesEventArgs(item);
				OnRetrieveItemProperties(retrieveItemPropertiesEventArgs);
				var itemProperties = retrieveItemPropertiesEventArgs.ItemProperties;
				// Get List View item and its cached properties
				var listViewItem = ListViewItemCache[itemName];
				var cachedProperties = ItemPropertiesCache[itemName];
				// Check changes
				foreach (ColumnHeader columnHeader in ListView.Columns)
				{
					// Every column, the first included, is compared by header text. Column index N
					// writes SubItems[N], so index 0 rewrites the item text.
					var text = itemProperties.ContainsKey(columnHeader.Text) ? itemProperties[columnHeader.Text] : string.Empty;
					var cachedText = cachedProperties.ContainsKey(columnHeader.Text) ? cachedProperties[columnHeader.Text] : string.Empty;
					if (text != cachedText)
					{
						if (!UpdateBegun)
						{
							ListView.BeginUpdate();
							UpdateBegun = true;
						}
						listViewItem.SubItems[columnHeader.Index].Text = text;
						cachedProperties[columnHeader.Text] = text;
					}
				}
				string cachedImageKey;
				if (!cachedProperties.TryGetValue("_IMAGE_KEY", out cachedImageKey))
				{
					cachedImageKey = string.Empty;
				}
				if (retrieveItemPropertiesEventArgs.ItemImageKey != cachedImageKey)
				{
					if (!UpdateBegun)
					{
						ListView.BeginUpdate();
						UpdateBegun = true;
					}
					listViewItem.ImageKey = retrieveItemPropertiesEventArgs.ItemImageKey;
					cachedProperties["_IMAGE_KEY"] = retrieveItemPropertiesEventArgs.ItemImageKey;
				}
				string cachedBackColor;
				if (!cachedProperties.TryGetValue("_BACK_COLOR", out cachedBackColor))
				{
					// A missing cached colour counts as White.
					cachedBackColor = Color.White.Name;
				}
				// The stripe colour is recomputed from the current index, so rows on screen are
				// restriped after removals or a sort. For example, a row cached as White that now
				// sits at index 3 becomes MintCream.
				var backColor = index % 2 == 0 ? Color.White : Color.MintCream;
				if (backColor.Name != cachedBackColor)
				{
					if (!UpdateBegun)
					{
						ListView.BeginUpdate();
						UpdateBegun = true;
					}
					listViewItem.BackColor = backColor;
					cachedProperties["_BACK_COLOR"] = backColor.Name;
				}
				string cachedToolTip;
				if (!cachedProperties.TryGetValue("_TOOLTIP", out cachedToolTip))
				{
					cachedToolTip = string.Empty;
				}
				if (retrieveItemPropertiesEventArgs.ItemToolTip != cachedToolTip)
				{
					if (!UpdateBegun)
					{
						ListView.BeginUpdate();
						UpdateBegun = true;
					}
					listViewItem.ToolTipText = retrieveItemPropertiesEventArgs.ItemToolTip;
					cachedProperties["_TOOLTIP"] = retrieveItemPropertiesEventArgs.ItemToolTip;
				}
			}
		}

		public event EventHandler<RetrieveItemNameEventArgs> RetrieveItemName;

		public event EventHandler<RetrieveItemPropertiesEventArgs> RetrieveItemProperties;

		/// <summary>
		/// When no handler is attached, ItemName stays null.
		/// </summary>
		protected virtual void OnRetrieveItemName(RetrieveItemNameEventArgs e)
		{
			RetrieveItemName?.Invoke(this, e);
		}

		protected virtual void OnRetrieveItemProperties(RetrieveItemPropertiesEventArgs e)
		{
			RetrieveItemProperties?.Invoke(this, e);
		}
	}

	public class RetrieveItemPropertiesEventArgs : EventArgs
	{
		public object Item { get; }

		public string ItemImageKey { get; set; }

		public Dictionary<string, string> ItemProperties { get; set; }

		public string ItemToolTip { get; set; }

		/// <summary>
		/// The defaults are empty strings and an empty dictionary, so a handler that sets nothing
		/// produces blank columns, no image key and no tooltip.
		/// </summary>
		public RetrieveItemPropertiesEventArgs(object item)
		{
			Item = item;
			ItemImageKey = string.Empty;
			ItemProperties = new Dictionary<string, string>();
			ItemToolTip = string.Empty;
		}
	}

	public class RetrieveItemNameEventArgs : EventArgs
	{
		public object Item { get; private set; }

		public object ItemName { get; set; }

		public RetrieveItemNameEventArgs(object item)
		{
			Item = item;
		}
	}
}
