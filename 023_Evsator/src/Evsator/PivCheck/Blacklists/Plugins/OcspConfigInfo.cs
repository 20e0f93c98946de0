#region

using System;
using System.Reflection;
using Evsator.Applications.Verification.Plugins.Configuration;

#endregion Directive List

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Declares the informational class for the OCSP configuration.
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class OcspConfigInfo
    {
        private readonly string _Address = "";
        private readonly bool _Enabled = false;
        private readonly bool _GenerateNonce = true;
        private readonly bool _ValidateResponseSignature = true;
        private readonly bool _AiaLookup = false;
        private readonly int _Timeout = 5;

        /// <summary>
        /// Returns the Uri where OCSP responses may be received from.
        /// </summary>
        public string Address
        {
            get { return _Address; }
        }

        /// <summary>
        /// Returns a value specifying wherther the OCSP configuration is enabled.
        /// </summary>
        public bool Enabled
        {
            get { return _Enabled; }
        }

        /// <summary>
        /// Returns a value specifying wherther nonces should be generated for OCSP requests.
        /// </summary>
        public bool GenerateNonce
        {
            get { return _GenerateNonce; }
        }

        /// <summary>
        /// Returns a value specifying wherther OCSP responses should be validated.
        /// </summary>
        public bool ValidateResponseSignature
        {
            get { return _ValidateResponseSignature; }
        }

        /// <summary>
        /// Returns a value specifying wherther the address should be lookup in the AIA extension of a certificate.
        /// </summary>
        public bool AiaLookup
        {
            get { return _AiaLookup; }
        }

        /// <summary>
        /// Returns the timeout value configured for OCSP responses.
        /// </summary>
        public int Timeout
        {
            get { return _Timeout; }
        }

        /// <summary>
        /// Constructs a new OCSP configuration information object.
        /// </summary>
        public OcspConfigInfo(string address, bool generateNonce, bool validateResponseSignature, bool enabled, bool aiaLookup, int timeout)
        {
            _Address = address;
            _GenerateNonce = generateNonce;
            _ValidateResponseSignature = validateResponseSignature;
            _Enabled = enabled;
            _AiaLookup = aiaLookup;
            _Timeout = timeout;
        }

        public OcspConfigInfo()
        {
        }

    }
}
