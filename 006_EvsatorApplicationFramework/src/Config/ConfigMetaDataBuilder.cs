/*
 * Assembles a ConfigMetaData through chained calls, holding at most one element and one selection
 * in progress. NewConfigMetaDataElement starts an element and the PutConfigMetaDataElement… calls
 * fill in its fields. NewConfigMetaDataElementSelection or PutConfigMetaDataElementSelection add
 * choices to that element; starting a new element or selection first commits whatever is pending.
 * ToConfigMetaData commits the last pending selection and element, then prefixes each category
 * with tabs so categories sort in first-seen order. A setter called before its matching New call
 * throws ConfigException.
 */
using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config {
    public class ConfigMetaDataBuilder : IConfigMetaDataBuilder {
        /// <summary>
        /// The element being filled in; null before the first element and right after each commit.
        /// </summary>
        private ConfigMetaDataElement mConfigMetaDataElement;
        /// <summary>
        /// The selection being filled in for the current element; null when none is pending.
        /// </summary>
        private ConfigMetaDataElementSelection mConfigMetaDataElementSelection;
        /// <summary>
        /// The result under construction; committed elements are copied into it, and
        /// ToConfigMetaData returns this same instance.
        /// </summary>
        private readonly ConfigMetaData mConfigMetaData = new ConfigMetaData();

        public IConfigMetaDataBuilder NewConfigMetaDataElement() {
            // The selection is committed before the element because that commit writes into the
            // current element; in the reverse order the element would already be null and the
            // selection commit would fail.
            FinalizeConfigMetaDataElementSelection();
            FinalizeConfigMetaDataElement();
            mConfigMetaDataElement = new ConfigMetaDataElement();
            return this;
        }

        public IConfigMetaDataBuilder NewConfigMetaDataElementSelection() {
            // Commits any pending selection first, so choices keep the order they were added in.
            FinalizeConfigMetaDataElementSelection();
            mConfigMetaDataElementSelection = new ConfigMetaDataElementSelection();
            return this;
        }

        protected IConfigMetaDataBuilder FinalizeConfigMetaDataElement() {
            if (mConfigMetaDataElement != null) {
                // Elements is a read-only view, so the list is copied, extended and assigned back;
                // the setter copies every element again, so each commit re-copies all elements so
                // far.
                IList<IConfigMetaDataElement> metaElements = new List<IConfigMetaDataElement>(mConfigMetaData.Elements);
                metaElements.Add(new ConfigMetaDataElement(mConfigMetaDataElement));
                mConfigMetaData.Elements = metaElements;
                // With the working element cleared, the element setters throw until
                // NewConfigMetaDataElement is called again.
                mConfigMetaDataElement = null;
            }
            return this;
        }

        protected IConfigMetaDataBuilder FinalizeConfigMetaDataElementSelection() {
            if (mConfigMetaDataElementSelection != null) {
                // The current selections are copied before being assigned back because the
                // Selections setter clears the element's list before it reads its argument;
                // passing the live list would empty it.
                IList<IConfigMetaDataElementSelection> selections = new List<IConfigMetaDataElementSelection>(mConfigMetaDataElement.Selections);
                selections.Add(new ConfigMetaDataElementSelection(mConfigMetaDataElementSelection));
                mConfigMetaDataElement.Selections = selections;
                mConfigMetaDataElementSelection = null;
            }
            return this;
        }

        /// <summary>
        /// By convention the category is sorted using the display name. This method adds a series of tabs so the category
        /// list is sorted as expected.
        /// </summary>
        protected void FixCategorySorting() {
            // Collects distinct non-blank categories in first-seen order; the comparison is exact,
            // so "General" and "general" count as two.
            List<String> cats = new List<string>();
            foreach (var element in mConfigMetaData.Elements) {
                if (!String.IsNullOrWhiteSpace(element.Category) && !cats.Contains(element.Category)) {
                    cats.Add(element.Category);
                }
            }

            var indent = new Dictionary<String, String>();
            foreach (var cat in cats) {
                // The earlier a category first appears, the more tabs it gets. Example: categories
                // A, B, C seen in that order get 3, 2 and 1 tabs, giving "\t\t\tA", "\t\tB" and
                // "\tC", which keep the order A, B, C when a sort compares the leading tabs.
                var spaces = String.Empty.PadLeft(cats.Count - cats.IndexOf(cat), '\t');
                indent.Add(cat, spaces);
            }

            // Each element with a category is replaced by a copy carrying the prefixed category,
            // and the whole list is reassigned because Elements is read-only; Elements is read
            // again on every pass, so earlier replacements are kept.
            for (int i = 0; i < mConfigMetaData.Elements.Count; i++) {
                IConfigMetaDataElement element = mConfigMetaData.Elements[i];
                if (!String.IsNullOrWhiteSpace(element.Category)) {
                    var newElement = new ConfigMetaDataElement(element);
                    newElement.Category = indent[element.Category] + element.Category;

                    var elements = new List<IConfigMetaDataElement>(mConfigMetaData.Elements);
                    elements[i] = newElement;

                    // Save the new meta data
                    mConfigMetaData.Elements = elements;
                }
            }
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementCategory(String category) {
            // Every element setter guards this way; it fails before the first
            // NewConfigMetaDataElement and again after a commit has cleared the working element.
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Category = category;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementCategory(ConfigMetaDataElementCategory category) {
            // The category text is the enum member's name.
            return PutConfigMetaDataElementCategory(category.ToString());
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementDefaultValue(Object defaultValue) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.DefaultValue = defaultValue;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementDescription(String description) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Description = description;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementFriendlyName(String friendlyName) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.FriendlyName = friendlyName;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementName(String name) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Name = name;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementNumericMaximum(Decimal numericMaximum) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.NumericMaximum = numericMaximum;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementNumericMinimum(Decimal numericMinimum) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.NumericMinimum = numericMinimum;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementOptional() {
            return PutConfigMetaDataElementOptional(true);
        }

        /// <summary>
        /// Optional and Required are one flag on the element, so whichever of the optional and
        /// required setters is called last wins.
        /// </summary>
        public IConfigMetaDataBuilder PutConfigMetaDataElementOptional(Boolean optional) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Optional = optional;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementPattern(String pattern) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Pattern = pattern;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementIsReadOnly() {
            return PutConfigMetaDataElementIsReadOnly(true);
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementIsReadOnly(Boolean readOnly) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.IsReadOnly = readOnly;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementRequired() {
            return PutConfigMetaDataElementRequired(true);
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementRequired(Boolean required) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.Required = required;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementSelection(String name, Object value) {
            // Starts a new selection, committing any pending one, then sets both of its fields; it
            // stays pending until the next selection, the next element or ToConfigMetaData.
            return NewConfigMetaDataElementSelection()
                .PutConfigMetaDataElementSelectionName(name)
                .PutConfigMetaDataElementSelectionValue(value);
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementSelections(
            IList<IConfigMetaDataElementSelection> selections) {
            // Each given selection is re-added by name and value and appended to the current
            // element's existing choices, not replacing them.
            foreach (IConfigMetaDataElementSelection selection in selections) {
                PutConfigMetaDataElementSelection(selection.Name, selection.Value);
            }
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementSelectionName(String name) {
            // A pending selection and a current element are both needed, because the selection is
            // later committed into that element.
            if (mConfigMetaDataElementSelection == null) {
                throw new ConfigException("You must call NewConfigMetaDataElementSelection() first.");
            }

            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }

            mConfigMetaDataElementSelection.Name = name;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementSelectionValue(Object value) {
            if (mConfigMetaDataElementSelection == null) {
                throw new ConfigException("You must call NewConfigMetaDataElementSelection() first.");
            }

            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }

            mConfigMetaDataElementSelection.Value = value;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementValueType(Type valueType) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            // A null type is stored as string by the element's ValueType setter.
            mConfigMetaDataElement.ValueType = valueType;
            return this;
        }

        public IConfigMetaDataBuilder PutConfigMetaDataElementValueTypeHint(ConfigMetaDataElementHint hint) {
            if (mConfigMetaDataElement == null) {
                throw new ConfigException("You must call NewConfigMetaDataElement() first.");
            }
            mConfigMetaDataElement.ValueTypeHint = hint;
            return this;
        }

        public IConfigMetaData ToConfigMetaData() {
            // Uses the same commit order as NewConfigMetaDataElement, so the last selection and
            // element are kept.
            FinalizeConfigMetaDataElementSelection();
            FinalizeConfigMetaDataElement();

            // Runs after the final commit so that the last element's category also gets its tabs.
            FixCategorySorting();

            // The caller receives the builder's own instance, not a copy, so further builder calls
            // change the returned object.
            return mConfigMetaData;
        }
    }
}
