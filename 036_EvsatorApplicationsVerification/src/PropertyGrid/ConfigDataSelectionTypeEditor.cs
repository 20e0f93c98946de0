/*
 * Shows the element's selection names in a ListBox dropped down through the grid's editor service,
 * and returns the chosen name. Picking any item closes the drop-down at once through the
 * SelectedIndexChanged handler.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification.PropertyGrid {
  public class ConfigDataSelectionTypeEditor : UITypeEditor {
    private readonly IConfigMetaDataElement element;
    private IWindowsFormsEditorService mWindowsFormsEditorService;

    public ConfigDataSelectionTypeEditor(IConfigMetaDataElement element) {
      this.element = element;
    }

    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
      return UITypeEditorEditStyle.DropDown;
    }

    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      // The service is kept in a field because the change handler needs it to close the drop-down.
      // Without a provider or service, the value is returned unchanged.
      mWindowsFormsEditorService = (provider != null) ? (IWindowsFormsEditorService) provider.GetService(typeof (IWindowsFormsEditorService)) : null;

      if (mWindowsFormsEditorService != null) {
        var listBox = new ListBox();
        listBox.SelectedIndexChanged += listBox_SelectedIndexChanged;
        if (element.Optional)
          listBox.Items.Add(string.Empty);
        foreach (var selection in element.Selections)
          listBox.Items.Add(selection.Name);
        // Converts the incoming stored value to its name, so that a dismissed drop-down still
        // returns a name rather than the raw value; the last match wins.
        foreach (var selection in element.Selections)
          if(object.Equals(selection.Value, value))
            value = selection.Name;
        // DropDownControl blocks until CloseDropDown is called or the user dismisses the list.
        mWindowsFormsEditorService.DropDownControl(listBox);
        // SelectedItem is null when the list was closed without a choice, so the earlier value is
        // kept.
        return listBox.SelectedItem ?? value;
      }
      return value;
    }

    void listBox_SelectedIndexChanged(object sender, EventArgs e) {
      mWindowsFormsEditorService.CloseDropDown();
    }
  }
}
