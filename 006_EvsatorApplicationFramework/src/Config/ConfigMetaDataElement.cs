using System;
using System.Collections.Generic;
using System.Text;

namespace Evsator.Application.Framework.Config {

    /// <summary>
    /// Metadata about an IConfigurable's metadata element.
    /// </summary>
    public class ConfigMetaDataElement : IConfigMetaDataElement, ICloneable {
        private string category;
        private string friendlyName;
        private string name;
        private string description = string.Empty;
        private decimal numericMaximum = decimal.MaxValue;
        private decimal numericMinimum = decimal.MinValue;
        private string pattern = string.Empty;
        private readonly List<IConfigMetaDataElementSelection> selections = new List<IConfigMetaDataElementSelection>();
        /// <summary>
        /// The defaults accept anything: string type, empty pattern and the full decimal range. A
        /// new element is required unless it is marked optional.
        /// </summary>
        private Type valueType = typeof(string);
        private ConfigMetaDataElementHint hint = ConfigMetaDataElementHint.Undefined;

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaDataElement() {
            IsReadOnly = false;
            Required = true;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaDataElement(IConfigMetaDataElement element) {
            // A null source keeps these defaults, except that Required stays false because the
            // parameterless constructor is not run.
            if (element == null) {

                // short-circuit
                return;
            }

            this.Category = element.Category;
            this.DefaultValue = element.DefaultValue;
            this.Description = element.Description;
            this.FriendlyName = element.FriendlyName;
            this.Name = element.Name;
            this.NumericMaximum = element.NumericMaximum;
            this.NumericMinimum = element.NumericMinimum;
            this.Pattern = element.Pattern;
            this.IsReadOnly = element.IsReadOnly;
            this.Required = element.Required;
            // The Selections setter copies each selection, so the copy shares no selection objects
            // with its source.
            this.Selections = element.Selections;
            this.ValueType = element.ValueType;
            this.ValueTypeHint = element.ValueTypeHint;
        }

        /// <summary>
        /// Category in the UI list.
        /// </summary>
        public string Category {
            get => category ?? String.Empty;
            // Null is stored as an empty string, so Category never returns null. The same rule
            // applies to the string properties below.
            set => category = value ?? String.Empty;
        }

        /// <summary>
        /// default value used for this element.
        /// </summary>
        public Object DefaultValue { get; set; }

        /// <summary>
        /// Text description that is more detailed than display name used for this element. For example: error-messages.
        /// </summary>
        public string Description {
            get => description ?? String.Empty;
            set => description = value ?? String.Empty;
        }

        /// <summary>
        /// Text display name usable when presenting UI for this element.
        /// </summary>
        public string FriendlyName {
            get => friendlyName ?? String.Empty;
            set => friendlyName = value ?? String.Empty;
        }

        /// <summary>
        /// Text name usable when accessing configurations. For example "ErrorMessages/RequiredFields".
        /// </summary>
        public string Name {
            get => name ?? String.Empty;
            set => name = value ?? String.Empty;
        }

        /// <summary>
        /// Numeric elements will be validated to ensure element is within the maximum configured value.
        /// </summary>
        public decimal NumericMaximum {
            get => numericMaximum;
            set => numericMaximum = value;
        }

        /// <summary>
        /// Numeric elements will be validated to ensure element is within the minimum configured value.
        /// </summary>
        public decimal NumericMinimum {
            get => numericMinimum;
            set => numericMinimum = value;
        }

        /// <summary>
        /// Indicates whether the element can be empty without violating requirements.
        /// </summary>
        public bool Optional {
            // Optional is not a separate flag; it is the inverse of Required, and setting either
            // one changes both.
            get => !Required;
            set => Required = !value;
        }

        /// <summary>
        /// If empty, string elements will not be validated. Otherwise, string elements will be
        /// validated against the given regular-expression pattern.
        /// </summary>
        public string Pattern {
            get => pattern ?? String.Empty;
            set => pattern = value ?? String.Empty;
        }

        /// <summary>
        /// Indicates whether the element can be edited in the UI.
        /// </summary>
        public bool IsReadOnly { get; set; }

        /// <summary>
        /// Indicates whether the element is required be non-empty for successful operation.
        /// </summary>
        public bool Required { get; set; }

        /// <summary>
        /// A collection of display-name-value pairs that describe the selections available. Element values are expected to be
        /// selected from this collection if non-null or non-empty.
        /// </summary>
        public IList<IConfigMetaDataElementSelection> Selections {
            // Unlike ConfigMetaData.Elements, this returns the live list, so callers can add to or
            // remove from it directly.
            get => this.selections;
            set {
                this.selections.Clear();
                foreach (IConfigMetaDataElementSelection selection in value) {
                    this.selections.Add(new ConfigMetaDataElementSelection(selection));
                }
            }
        }

        /// <summary>
        /// Type of value expected for element.
        /// </summary>
        public Type ValueType {
            get => valueType;
            // A null type falls back to string, so ValueType never returns null.
            set => valueType = value ?? typeof(string);
        }

        /// <summary>
        /// A hint that can help interfaces understand what type of element this is and how to present it to the user
        /// as well as improving semantic validation.
        /// </summary>
        public ConfigMetaDataElementHint ValueTypeHint {
            get => hint;
            set => hint = value;
        }

        /// <summary>
        /// Clone the current object.
        /// </summary>
        public object Clone() {
            return new ConfigMetaDataElement(this);
        }

        /// <summary>
        /// Returns a string representation of the object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        /// <filterpriority>2</filterpriority>
        public override string ToString() {

            StringBuilder selectionsClempb = new StringBuilder();
            foreach (IConfigMetaDataElementSelection selection in this.selections) {
                selectionsClempb.Append((selectionsClempb.Length > 0 ? ", " : "") + selection);
            }

            return new StringBuilder().Append(typeof(Type).Name).Append(" { ")
                .Append("Optional=").Append(this.Optional).Append(", ")
                .Append("Category=").Append(this.Category).Append(", ")
                .Append("Default=").Append(this.DefaultValue).Append(", ")
                .Append("Description=").Append(this.Description).Append(", ")
                .Append("Name=").Append(this.Name).Append(", ")
                .Append("NumericMaximum=").Append(this.NumericMaximum).Append(", ")
                .Append("NumericMinimum=").Append(this.NumericMinimum).Append(", ")
                .Append("Pattern=").Append(this.Pattern).Append(", ")
                .Append("Selections=").Append(selectionsClempb).Append(", ")
                .Append("ValueType=").Append(this.ValueType).Append(", ")
                .Append("ValueTypeHint=").Append(this.ValueTypeHint).Append(" }")
                .ToString();
        }
    }
}
