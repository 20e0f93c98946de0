/*
 * Holds an address string and an enabled flag, both read-only after construction.
 */
#region

using Evsator.Applications.Verification.Plugins.Configuration;

#endregion Directive List

namespace Evsator.PivCheck.Blacklists.Plugins
{
    public class PKIAddressInfo
    {
        private readonly string _Address = "";
        private readonly bool _Enabled = true;

        public string Address
        {
            get { return _Address; }
        }

        public bool Enabled
        {
            get { return _Enabled; }
        }

        public PKIAddressInfo()
        {
            _Address = "";
            // Overrides the field initializer, so a parameterless instance is disabled with an
            // empty address.
            _Enabled = false;
        }

        public PKIAddressInfo(string address, bool enabled)
        {
            _Address = address;
            _Enabled = enabled;
        }
    }
}
