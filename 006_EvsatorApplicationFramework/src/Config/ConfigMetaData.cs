/*
 * Holds the descriptions of one configurable object's settings and checks a configuration against
 * them. The element list is owned privately: the setter and copy constructor copy every element
 * into new ConfigMetaDataElement instances, and the getter hands out a read-only view, so outside
 * code can only replace the list as a whole. NewConfiguration builds a ConfigData from this
 * template. PreValidateConfiguration walks the elements in list order and throws ConfigException
 * on the first rule a value breaks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Evsator.Application.Framework.Config {

    /// <summary>
    /// Metadata about an IConfigurable object.
    /// </summary>
    public class ConfigMetaData : IConfigMetaData, ICloneable {

        /// <summary>
        /// Metadata about an IConfigurable's metadata.
        /// </summary>
        private readonly List<IConfigMetaDataElement> elements = new List<IConfigMetaDataElement>();

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaData() {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ConfigMetaData(IConfigMetaData metaData) {
            // A null source leaves the element list empty rather than throwing.
            if (metaData == null) {

                // short-circuit
                return;
            }

            // Goes through the Elements setter, so each element is copied and none is shared with
            // the source metadata.
            this.Elements = metaData.Elements;
        }

        /// <summary>
        /// Metadata about an IConfigurable's metadata.
        /// </summary>
        public IList<IConfigMetaDataElement> Elements {
            get {
                // The read-only wrapper views the live list, so callers see later changes but
                // cannot add or remove; to edit, copy the list, change the copy and assign it
                // back, as the builder does.
                return this.elements.AsReadOnly();
            }
            set {
                // Clearing first means an assignment replaces the list rather than appending to
                // it; a null value throws once the list has already been cleared.
                this.elements.Clear();
                foreach (IConfigMetaDataElement element in value) {
                    // Each element goes through ConfigMetaDataElement's copy constructor, which
                    // also copies that element's selections.
                    this.elements.Add(new ConfigMetaDataElement(element));
                }
            }
        }

        /// <summary>
        /// Gets the metadata about a meta-data element identified by name.
        /// </summary>
        public IConfigMetaDataElement Get(string elementName) {
            // Linear search with exact, case-sensitive name comparison; if names repeat, the first
            // match wins.
            foreach (IConfigMetaDataElement metaDataElement in elements) {
                if (metaDataElement.Name == elementName) {
                    return metaDataElement;
                }
            }
            // A missing name gives null, not an exception.
            return null;
        }

        /// <summary>
        /// Generates a configuration using the template provided by the metadata.
        /// </summary>
        public IConfigData NewConfiguration() {
            return new ConfigData(this);
        }

        /// <summary>
        /// Pre-validates a configuration using the template provided by the metadata to ensure configuration
        /// is valid before it is written/used.
        /// </summary>
        public void PreValidateConfiguration(IConfigData configuration) {
            // A null configuration is rejected up front; an empty element list passes with no
            // checks at all.
            if (configuration == null) {
                throw new ArgumentNullException("configuration");
            }

            foreach (IConfigMetaDataElement element in this.Elements) {
                Object value = configuration.Get(element.Name);
                // Convert.ToString turns null into an empty string, so null and blank values take
                // the same path, and the pattern, path and boolean checks all work on this text
                // form.
                String valueText = Convert.ToString(value);

                // check optional or null
                if (String.IsNullOrEmpty(valueText)) {
                    // Blank required elements fail here; blank optional ones skip every later
                    // check, so an optional File element left empty passes even though no file
                    // exists.
                    if (!element.Optional) {
                        throw new ConfigException(
                            "Configuration element '" + element.Name + "' has an illegal blank or null value.");
                    }

                    // skip validation of null/empty optional elements
                    continue;
                }

                // validate numeric hints
                if (element.ValueTypeHint == ConfigMetaDataElementHint.Numeric) {
                    // Convert.ToDecimal throws its own FormatException or InvalidCastException,
                    // not ConfigException, when the value is neither numeric text nor a number.
                    Decimal testValue = Convert.ToDecimal(value);
                    // Bounds are inclusive. Example: with minimum 1 and maximum 65535, "0" fails
                    // this test, "70000" fails the next one, and "1" and "65535" both pass.
                    if (testValue < element.NumericMinimum) {
                        throw new ConfigException("Configuration element '"
                                                  + element.Name + "' has value '"
                                                  + value + "' that is out of range.");
                    }

                    if (testValue > element.NumericMaximum) {
                        throw new ConfigException("Configuration element '"
                                                  + element.Name + "' has value '"
                                                  + value + "' that is out of range.");
                    }
                }

                // validate selection
                if (element.ValueTypeHint == ConfigMetaDataElementHint.Selection) {

                    // first test items exactly equal
                    Boolean validated = element.Selections
                        .Any(e => Object.Equals(e.Value, value));

                    // next test items converted to string
                    if (!validated) {
                        // The fallback compares text forms and ignores case. For example, a long 3
                        // against a selection holding int 3 fails Object.Equals but matches as
                        // "3", and "TRUE" matches a selection holding true.
                        validated = element.Selections
                            .Any(e => String.Equals(
                                Convert.ToString(e.Value),
                                Convert.ToString(value),
                                StringComparison.OrdinalIgnoreCase));
                    }

                    // still not validated, fail
                    if (!validated) {
                        // An element hinted as Selection with no selections rejects every
                        // non-blank value.
                        throw new ConfigException("Configuration element '"
                                                  + element.Name + "' has illegal value '"
                                                  + value + "'.");
                    }
                }

                // validate patterns
                if (!String.IsNullOrEmpty(element.Pattern)) {
                    // The pattern applies whatever the hint. Regex.IsMatch succeeds on a match
                    // anywhere in the text unless the pattern is anchored with ^ and $.
                    Boolean ok = Regex.IsMatch(valueText, element.Pattern);
                    if (!ok) {
                        throw new ConfigException("Configuration element '" + element.Name + "' has illegal value '" +
                                                  valueText + "'.");
                    }
                }

                // validate directory
                if (element.ValueTypeHint == ConfigMetaDataElementHint.Directory) {
                    // The check runs against the file system at validation time, so the result
                    // depends on the current machine and process rights; Directory.Exists also
                    // returns false when access is denied.
                    if (!Directory.Exists(valueText)) {
                        throw new ConfigException("Configuration element '" + element.Name + "' with value '" +
                                                  valueText + "' is not a valid directory or you do not have permission" +
                                                  " to read it.");
                    }
                }

                // validate file
                if (element.ValueTypeHint == ConfigMetaDataElementHint.File) {
                    // Like the directory check, File.Exists returns false both for a missing path
                    // and for one the process cannot access.
                    if (!File.Exists(valueText)) {
                        throw new ConfigException("Configuration element '" + element.Name + "' with value '" +
                                                  valueText + "' is not a valid file or you do not have permission" +
                                                  " to read it.");
                    }
                }

                // validate boolean
                if (element.ValueTypeHint == ConfigMetaDataElementHint.Boolean) {
                    Boolean checkValue;
                    // Boolean.TryParse accepts only true or false, in any letter case; values such
                    // as "1" or "yes" fail.
                    if (!Boolean.TryParse(valueText, out checkValue)) {
                        throw new ConfigException("Configuration element '" + element.Name + "' with value '" +
                                                  valueText + "' is not a valid boolean.");
                    }
                }
            }
        }

        /// <summary>
        /// Clone the current object.
        /// </summary>
        public object Clone() {
            // The clone gets its own copies of the elements, so replacing one object's list does
            // not affect the other.
            return new ConfigMetaData(this);
        }

        /// <summary>
        /// Returns a string representation of the object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        /// <filterpriority>2</filterpriority>
        public override string ToString() {
            StringBuilder element = new StringBuilder();
            foreach (IConfigMetaDataElement item in this.elements) {
                // Joins each element's own ToString output with commas.
                element.Append((element.Length > 0 ? ", " : "") + item);
            }
            return new StringBuilder().Append(typeof(Type).Name).Append(" { ")
                .Append("Elements=").Append(element).Append(" }")
                .ToString();
        }
    }
}
