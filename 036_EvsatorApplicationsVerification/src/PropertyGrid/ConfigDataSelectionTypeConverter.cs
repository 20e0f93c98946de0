/*
 * Converts between the selection names shown in the grid and the values stored in configuration
 * for one metadata element. GetStandardValues fills the grid's drop-down, and because the list is
 * exclusive, only those names can be picked. ConvertFrom maps a picked name back to its stored
 * value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification.PropertyGrid {
  public class ConfigDataSelectionTypeConverter : TypeConverter {
    public ConfigDataSelectionTypeConverter(IConfigMetaDataElement element) {
      Element = element;
    }

    public IConfigMetaDataElement Element { get; set; }

    public override bool GetStandardValuesExclusive(ITypeDescriptorContext context) {
      return true;
    }

    public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
      return Element.ValueTypeHint == ConfigMetaDataElementHint.Selection;
    }

    public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
      var selections = new List<object>();
      // An optional element gets a leading empty entry, so the user can clear it; ConvertFrom
      // turns that empty entry into null.
      if (Element.Optional)
        selections.Add(string.Empty);
      foreach (var selection in Element.Selections)
        selections.Add(selection.Name);
      return new StandardValuesCollection(selections);
    }

    public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) {
      return sourceType == typeof(string);
    }

    /// <summary>
    /// Blank input on an optional element yields null, as does a name that matches no selection;
    /// the first selection with a matching name wins.
    /// </summary>
    public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
      var selectedItem = Convert.ToString(value);
      if (Element.Optional && string.IsNullOrWhiteSpace(selectedItem))
        return null;

      foreach (var selection in Element.Selections) {
        if (selection.Name == selectedItem) {
          return selection.Value;
        }
      }

      return null;
    }
  }
}
