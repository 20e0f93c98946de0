/*
 * Wizard page that lets the user pick a smart card reader from those listed in the application
 * framework's configuration. Assigning ApplicationFramework rebuilds the combo box list, with a
 * placeholder entry first and the configured readers after it. It then restores the earlier choice
 * or picks a default. SmartCardReader and IsSmartCardReaderValidated read the current selection,
 * and the Format handler turns each item into its display text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Wizard
{
    public partial class SmartCardReaderWizardPageControl : UserControl
    {
        /// <summary>
        /// This placeholder is kept at the head of every list and is selected when no configured
        /// reader matches. It is the same instance across rebinds, so selecting it by reference
        /// works.
        /// </summary>
        private readonly IConfiguredDevice NullSmartCardReader = new ConfiguredDevice();

        public SmartCardReaderWizardPageControl()
        {
            InitializeComponent();
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework
        {
            get { return ApplicationFrameworkInternal; }
            set
            {
                // The reader selected before this call is read next, before DataSource is
                // replaced, so that it can be found again in the new list. On the first assignment
                // nothing is selected yet, so the default branch below runs.
                ApplicationFrameworkInternal = value;

                // initialize smartcard reader's fields
                ISmartcardReaderConfiguration scReaderConfig = SmartCardReader;

                // initialization
                var scReaders = new List<Object>()
                {
                    NullSmartCardReader
                };

                // enumerate all smartcard readers existing in configuration
                if (value != null && value.Configuration.CardReaderDevices.Any())
                {
                    scReaders.AddRange(value.Configuration.CardReaderDevices);
                }

                // bind the items
                scReaderComboBox.DataSource = scReaders;

                // Matching is by AssemblyPath rather than by reference, since the new list may
                // hold different objects. For example, a reader chosen earlier with path X is
                // reselected if any new entry has path X, and otherwise the placeholder is
                // selected.
                if (scReaderConfig != null)
                {
                    //select the reader with the same assembly path
                    scReaderComboBox.SelectedItem =
                        scReaders.Where(e => e is ISmartcardReaderConfiguration)
                                 .Cast<ISmartcardReaderConfiguration>().FirstOrDefault(
                                     e => e.AssemblyPath == scReaderConfig.AssemblyPath)
                        ?? NullSmartCardReader;
                }
                else if (scReaders.Count > 0)
                {
                    //select the first actual reader
                    scReaderComboBox.SelectedItem =
                        scReaders.FirstOrDefault(e => e is ISmartcardReaderConfiguration) ?? NullSmartCardReader;
                }
                else
                {
                    //select null reader by default
                    scReaderComboBox.SelectedItem = NullSmartCardReader;
                }
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        IApplicationFramework ApplicationFrameworkInternal { get; set; }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean IsSmartCardReaderValidated
        {
            // True only when the selected item is an ISmartcardReaderConfiguration.
            get { return SmartCardReader != null; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ISmartcardReaderConfiguration SmartCardReader
        {
            get { return scReaderComboBox.SelectedItem as ISmartcardReaderConfiguration; }
            set { scReaderComboBox.SelectedItem = value; }
        }

        // class methods

        private void scReaderComboBox_Format(object sender, ListControlConvertEventArgs e)
        {
            // Items that are not ISmartcardReaderConfiguration show as blank text, and readers
            // show their Description.
            e.Value = String.Empty;

            ISmartcardReaderConfiguration smartcardReaderConfig = e.ListItem as ISmartcardReaderConfiguration;
            if (smartcardReaderConfig != null)
            {
                e.Value = smartcardReaderConfig.Description;
            }
        }
    }
}
