/*
 * Exposes one named entry of an IConfigData as a property-grid property, taking its type, display
 * name, read-only state and edit hints from the entry's metadata element, which is looked up by
 * name on every access. Values pass through GetValue and SetValue to Configuration.Get and
 * Configuration.Put. For Selection entries the grid works with a selection's Name while the
 * configuration stores its Value. The editor and converter handed out here use those same names.
 * The component argument is ignored throughout: the descriptor always acts on the configuration
 * given to its constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification.PropertyGrid {
  public class ConfigDataPropertyDescriptor : PropertyDescriptor {
    readonly IConfigData configuration;

    readonly string elementName;

    public IConfigData Configuration {
      get { return configuration; }
    }

    public IConfigMetaData MetaData {
      get { return configuration.MetaData; }
    }

    public IConfigMetaDataElement MetaDataElement {
      get { return MetaData.Get(ElementName); }
    }

    public string ElementName {
      get { return elementName; }
    }

    public ConfigDataPropertyDescriptor(IConfigData configuration, string elementName)
        : base(elementName, null) {
      this.configuration = configuration;
      this.elementName = elementName;
    }

    public override AttributeCollection Attributes {
      get {
        // A fresh collection is built from the current metadata on every read, so category,
        // password masking and description always follow the element as it is now.
        var attributes = new List<Attribute>(AttributeArray);

        // category attribute
        if (!string.IsNullOrWhiteSpace(MetaDataElement.Category))
          attributes.Add(new CategoryAttribute(MetaDataElement.Category));

        // password attribute
        if (MetaDataElement.ValueTypeHint == ConfigMetaDataElementHint.Password)
          attributes.Add(new PasswordPropertyTextAttribute(true));

        // description attribute
        #region description
        var description = string.Empty;

        // base description
        if (!string.IsNullOrWhiteSpace(MetaDataElement.Description))
          description = MetaDataElement.Description;

        // add optional
        if (MetaDataElement.Optional && !(description.ToLower().Contains("optional")))
          description = (description + " Optional.").Trim();

        // add required
        if (MetaDataElement.Required && !(description.ToLower().Contains("required")))
          description = (description + " Required.").Trim();

        // add numeric range
        if (MetaDataElement.ValueTypeHint == ConfigMetaDataElementHint.Numeric &&
            MetaDataElement.NumericMaximum != MetaDataElement.NumericMinimum)
          description = string.Format(
                              "{0} Range: {1} to {2}.",
                              description,
                              MetaDataElement.NumericMinimum,
                              MetaDataElement.NumericMaximum).Trim();

        // add is read-only
        if (MetaDataElement.IsReadOnly)
          description = (description + " Read-only.");

        // add default value
        var value = MetaDataElement.DefaultValue;
        // Convert.ToString turns a null default into an empty string, so a missing default takes
        // the "no default value" branch.
        var svalue = Convert.ToString(value).Trim();
        if (string.IsNullOrWhiteSpace(svalue))
          description = (description + " There is no default value.").Trim();
        if (!string.IsNullOrWhiteSpace(svalue)) {
          if (MetaDataElement.ValueTypeHint == ConfigMetaDataElementHint.Selection) {
            // A selection default is shown by its name. This yields null when no selection has
            // that value, and SingleOrDefault throws when more than one does.
            svalue = MetaDataElement.Selections.Where(x => object.Equals(x.Value, value)).Select(x => x.Name).SingleOrDefault();
          }
          description = (description + " Default: " + svalue).Trim();
        }

        // The attribute is added only when there is text, so elements without any metadata notes
        // get no description.
        if (!string.IsNullOrWhiteSpace(description))
          attributes.Add(new DescriptionAttribute(description));
        #endregion

        return new AttributeCollection(attributes.ToArray());
      }
    }

    public override string DisplayName {
      get { return Configuration.MetaData.Get(ElementName).FriendlyName; }
    }

    public override bool CanResetValue(object component) {
      return true;
    }

    /// <summary>
    /// Maps the value hint to the drop-down or dialog editor the grid opens; hints not listed here
    /// use the base editor.
    /// </summary>
    public override object GetEditor(Type editorBaseType) {
      switch (MetaDataElement.ValueTypeHint) {
        default:
          return base.GetEditor(editorBaseType);
        case ConfigMetaDataElementHint.Undefined:
          return base.GetEditor(editorBaseType);
        case ConfigMetaDataElementHint.Directory:
          return new System.Windows.Forms.Design.FolderNameEditor();
        case ConfigMetaDataElementHint.File:
          return new System.Windows.Forms.Design.FileNameEditor();
        case ConfigMetaDataElementHint.Numeric:
          return new ConfigDataNumericTypeEditor(MetaDataElement);
        case ConfigMetaDataElementHint.Selection:
          return new ConfigDataSelectionTypeEditor(MetaDataElement);
      }
    }

    /// <summary>
    /// Translates the stored value into its selection name for display. If no selection matches,
    /// the raw value is returned; if several match, the last one wins.
    /// </summary>
    public override object GetValue(object component) {
      var value = Configuration.Get(ElementName);
      if (MetaDataElement.ValueTypeHint == ConfigMetaDataElementHint.Selection) {
        foreach (var selection in MetaDataElement.Selections)
          if (object.Equals(selection.Value, value))
            value = selection.Name;
      }
      return value;
    }

    public override void ResetValue(object component) {
      // Writes the metadata default back into the configuration; CanResetValue returning true
      // offers this reset for every entry.
      Configuration.Put(ElementName, Configuration.MetaData.Get(ElementName).DefaultValue);
    }

    public override void SetValue(object component, object value) {
      // Reverses the name mapping done in GetValue. Text that matches no name is passed on
      // unchanged.
      if (MetaDataElement.ValueTypeHint == ConfigMetaDataElementHint.Selection) {
        var nv = Convert.ToString(value);
        foreach (var selection in MetaDataElement.Selections) {
          if (selection.Name == nv) {
            value = selection.Value;
          }
        }
      }
      // Convert.ChangeType coerces the value to the element's declared type and throws if it
      // cannot convert it.
      Configuration.Put(ElementName, Convert.ChangeType(value, MetaDataElement.ValueType));
    }

    public override bool ShouldSerializeValue(object component) {
      // Returning false keeps the grid from showing any value as changed from its default.
      return false;
    }

    public override Type ComponentType {
      get { return typeof(IConfigData); }
    }

    public override TypeConverter Converter {
      get {
        switch (MetaDataElement.ValueTypeHint) {
          default:
            return base.Converter;
          case ConfigMetaDataElementHint.Selection:
            return new ConfigDataSelectionTypeConverter(MetaDataElement);
        }
      }
    }

    public override bool IsReadOnly {
      get { return MetaDataElement.IsReadOnly; }
    }

    public override Type PropertyType {
      get { return MetaDataElement.ValueType; }
    }
  }
}
