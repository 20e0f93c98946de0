/*
 * Property-grid editor that edits a number through a NumericUpDown dropped below the grid row. The
 * control is bounded by the minimum and maximum of the metadata element supplied at construction.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification.PropertyGrid
{
    public class ConfigDataNumericTypeEditor : UITypeEditor
    {
        private readonly IConfigMetaDataElement mElement;

        public ConfigDataNumericTypeEditor(IConfigMetaDataElement element)
        {
            if (element == null)
            {
                throw new ArgumentNullException("element");
            }
            mElement = element;
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            // DropDown style makes the grid show an arrow button and call EditValue when it is
            // clicked.
            return UITypeEditorEditStyle.DropDown;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if (context != null && provider != null)
            {
                var service =
                    (IWindowsFormsEditorService)
                    provider.GetService(typeof(IWindowsFormsEditorService));

                if (service != null)
                {
                    // Minimum and Maximum are set before Value, and Value must then lie within
                    // that range or NumericUpDown throws. A null value converts to 0.
                    var control = new NumericUpDown()
                    {
                        DecimalPlaces = 0,
                        Maximum = mElement.NumericMaximum,
                        Minimum = mElement.NumericMinimum,
                        Value = Convert.ToDecimal(value)
                    };
                    // This call blocks until the drop-down closes, and the chosen number is
                    // returned as a decimal whatever the type of the incoming value.
                    service.DropDownControl(control);
                    return control.Value;
                }
            }
            // Without a context, a provider or an editor service, the value comes back unchanged.
            return value;
        }
    }
}
