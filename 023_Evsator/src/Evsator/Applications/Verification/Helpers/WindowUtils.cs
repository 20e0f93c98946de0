// The two helpers of 036_EvsatorApplicationsVerification's Helpers namespace that the OCSP and SCVP
// dialogs call, kept internal so that they give way to 036's own once 023 compiles against it.
using System.Windows.Forms;

namespace Evsator.Applications.Verification.Helpers
{
    internal static class WindowUtils
    {
        public static void ShowInfoMessage(string title, string text)
        {
            MessageBox.Show(text, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    internal static class NumericUpDownExtensions
    {
        /// <summary>Sets the value, held within the control's Minimum and Maximum.</summary>
        public static void SetBoundedValue(this NumericUpDown control, int value)
        {
            control.Value = System.Math.Max(control.Minimum, System.Math.Min(control.Maximum, value));
        }
    }
}

// Named in using lines of the plug-in's files only.
namespace Evsator.Applications.Verification.Plugins.Configuration { }
namespace Evsator.Application.Framework.Controls { }
