using Microsoft.VisualBasic.CompilerServices;

namespace CertConfig
{
    public partial class MyFunctions
    {
        /// <summary>
        /// Converts like VB's CLng (half to even). On Nothing, overflow or non-numeric text it
        /// returns false and lngValue keeps its old value.
        /// </summary>
        public static bool GetLong(object vntValue, ref long lngValue)
        {
            if (vntValue == null)
            {
                return false;
            }
            try
            {
                lngValue = Conversions.ToLong(vntValue);
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }
    }
}
