/*
 * Returns the PIVCheckAPICore system ID, or exception text in its place if reading it throws.
 */
using System;
using Evsator.PIVCheckAPI;

namespace ValidationSystemHelper
{
    public class CValidationSystemHelper
    {
        public string GetSystemID()
        {
            string ret = "";
            try
            {
                ret = PIVCheckAPICore.SystemID;
            }
            catch (Exception ex)
            {
                // Callers cannot tell an error from an ID; the inner exception's text is used when
                // present.
                ret = ex.InnerException != null ? ex.InnerException.ToString() : ex.ToString();
            }
            return ret;
        }
    }
}
