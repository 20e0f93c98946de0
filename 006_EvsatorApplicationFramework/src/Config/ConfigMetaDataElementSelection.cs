using System;
using System.Text;

namespace Evsator.Application.Framework.Config {

    /// <summary>
    /// Metadata about an IConfigurable's metadata element's metadata element.
    /// </summary>
    public class ConfigMetaDataElementSelection : IConfigMetaDataElementSelection, ICloneable {
        /// <summary>
        /// value associated with selection.
        /// </summary>
        private object value;
        /// <summary>
        /// Starts as empty, and the setter turns null into empty, so Name never returns null.
        /// </summary>
        private string name = string.Empty;

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaDataElementSelection() {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaDataElementSelection(IConfigMetaDataElementSelection selection) {
            if (selection == null) {

                // short-circuit
                return;
            }
            this.Name = selection.Name;
            this.Value = selection.Value;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaDataElementSelection(string name, object value) {
            this.Name = name;
            this.Value = value;
        }

        /// <summary>
        /// The name displayed in UIs for this choice.
        /// </summary>
        public string Name {
            get => name;
            set => name = value ?? string.Empty;
        }

        /// <summary>
        /// value associated with selection.
        /// </summary>
        public object Value {
            get => value;
            set => this.value = value;
        }

        /// <summary>
        /// Clone the current object.
        /// </summary>
        public object Clone() {
            return new ConfigMetaDataElementSelection(this);
        }

        /// <summary>
        /// Returns a string representation of the object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        /// <filterpriority>2</filterpriority>
        public override string ToString() {
            return new StringBuilder().Append(typeof(Type).Name).Append(" { ")
                .Append("Name=").Append(this.Name).Append(", ")
                .Append("Value=").Append(this.Value).Append(" }")
                .ToString();
        }
    }
}
