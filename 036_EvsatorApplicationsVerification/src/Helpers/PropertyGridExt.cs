/*
 * Reads and sets a PropertyGrid's help-pane line count and its label splitter position by
 * reflecting on the grid's internal members. The help-line methods look for the child control
 * whose type is named DocComment. The splitter methods go through the grid's internal view object
 * and return 0 or do nothing when that view cannot be obtained.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Helpers
{
	public static class PropertyGridExt
	{
		/// <summary>
		/// Returns the Lines value of the first DocComment child, converted to int, or 0 when the
		/// grid has no such child.
		/// </summary>
		public static int GetPropertyGridHelpLines(this System.Windows.Forms.PropertyGrid grid)
		{
			foreach (Control control in grid.Controls)
			{
				if (control.GetType().Name == "DocComment")
				{
					return Convert.ToInt32(control.GetType().GetProperty("Lines").GetValue(control, null));
				}
			}
			return 0;
		}

		public static int GetPropertyGridSplitterPosition(this System.Windows.Forms.PropertyGrid grid)
		{
			var propertyGridView = GetPropertyGridView(grid);
			if (propertyGridView == null)
			{
				return 0;
			}
			// Reads the non-public InternalLabelWidth property of the view, which is taken here as
			// the current splitter position.
			return
				Convert.ToInt32(propertyGridView.GetType()
					.GetProperty("InternalLabelWidth", BindingFlags.NonPublic | BindingFlags.Instance)
					.GetValue(propertyGridView, null));
		}

		/// <summary>
		/// A null result is handled by both splitter methods: the getter then returns 0 and the
		/// setter returns without changing anything.
		/// </summary>
		private static object GetPropertyGridView(this System.Windows.Forms.PropertyGrid grid)
		{
			// Mono's PropertyGrid has no such method: the view is then null.
			var method = grid.GetType().GetMethod("GetPropertyGridView", BindingFlags.NonPublic | BindingFlags.Instance);
			return method == null ? null : method.Invoke(grid, null);
		}

		public static void SetPropertyGridHelpLines(this System.Windows.Forms.PropertyGrid grid, int helpLines)
		{
			foreach (Control control in grid.Controls)
			{
				var type = control.GetType();
				if ((type.BaseType != null) && (type.Name == "DocComment"))
				{
					// The userSized field is looked up on DocComment's base type rather than on
					// DocComment itself, and it is set to true only when that field exists.
					var userSized = type.BaseType.GetField("userSized", BindingFlags.NonPublic | BindingFlags.Instance);
					if (userSized != null)
					{
						userSized.SetValue(control, true);
					}
					type.GetProperty("Lines").SetValue(control, helpLines, null);
					// The help pane is made visible after Lines is set, and the loop stops at the
					// first match, so only one DocComment is changed.
					grid.HelpVisible = true;
					break;
				}
			}
		}

		public static void SetPropertyGridSplitterPosition(this System.Windows.Forms.PropertyGrid grid, int splitterPosition)
		{
			var propertyGridView = GetPropertyGridView(grid);
			if (propertyGridView == null)
			{
				return;
			}
			// MoveSplitterTo is invoked on the view with the new position as its only argument.
			propertyGridView.GetType()
				.GetMethod("MoveSplitterTo", BindingFlags.NonPublic | BindingFlags.Instance)
				.Invoke(propertyGridView, new object[] { splitterPosition });
		}
	}
}
