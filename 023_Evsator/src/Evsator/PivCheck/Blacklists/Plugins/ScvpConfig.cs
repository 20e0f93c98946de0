using System.Reflection;
using Evsator.Application.Framework;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    using Org.BouncyCastle.Crypto.Parameters;
    using System.Collections.Generic;

    /// <summary>
    /// Represents configuration settings for an <see cref="ScvpPlugin">SCVP plugin</see>.
    /// </summary>
    [Obfuscation]
    public class ScvpConfig
    {
        /// <summary>
        /// The plugin, server HTTPS certificate validation and response signature validation are enabled by default, while every other flag here defaults to false.
        /// </summary>
        private bool _enabled = true;
        /// <summary>
        /// Gets or sets a value determining whether the <see cref="ScvpPlugin"/> should use the SCVP service
        /// for building paths and verifying certificates issued by trust anchors. Default value is true.
        /// </summary>
        public bool Enabled {
            get { return _enabled; }
            set { _enabled = value; }
        }

        /// <summary>
        /// An empty string means no server has been set, and this class does not check the value.
        /// </summary>
        private string _scvpServer = "";
        /// <summary>
        /// Gets or sets the URI of the SCVP service used to validate certificates.
        /// </summary>
        public string ScvpServer {
            get { return _scvpServer; }
            set { _scvpServer = value; }
        }

        private bool _validateSslCert = true;
        /// <summary>
        /// Gets or sets a value determining whether the SCVP connection requires the server HTTPS certificate to be valid.
        /// <para>Default value is true.</para>
        /// </summary>
        public bool ValidateSslCertificate
        {
            get { return _validateSslCert; }
            set { _validateSslCert = value; }
        }

        private bool _sign;
        /// <summary>
        /// Gets or sets a value determining if SCVP requests will be signed.
        /// Setting to true requires setting the <see cref="SigningCert" /> and <see cref="SigningCertPassword"/>.
        /// <para>Default value is false.</para>
        /// </summary>
        public bool Sign
        {
            get { return _sign; }
            set { _sign = value; }
        }

        private string _signingCert = "";
        /// <summary>
        /// Gets or sets the PKCS#12 file used to sign SCVP requests when <see cref="Sign"/> is set to true.
        /// </summary>
        public string SigningCert
        {
            get
            { 
                // A stored value that starts with the %PIVCHECK% marker is expanded back to the
                // current application directory, so a saved setting keeps working after the
                // application is moved.
                string value = (_signingCert ?? "").Trim();
                // Only a marker at position 0 counts, but Replace then swaps every occurrence in
                // the string, not just the leading one.
                if (value.IndexOf("%PIVCHECK%") == 0)
                    value = value.Replace("%PIVCHECK%", Directories.AppDir);
                return value;
            }
            set
            {
                // The setter is the inverse of the getter: a path under the application directory
                // is stored relative to the %PIVCHECK% marker, and any other path is stored as
                // given.
                string appDir = Directories.AppDir;
                // Null becomes an empty string and surrounding whitespace is removed before the
                // prefix test, so a leading space cannot hide the application directory.
                value = (value ?? "").Trim();
                // IndexOf with a string argument compares using the current culture and is
                // case-sensitive, so a path that differs from Directories.AppDir only in letter
                // case stays absolute.
                if (value.IndexOf(appDir) == 0)
                    value = value.Replace(appDir, "%PIVCHECK%");
                _signingCert = value;
            }
        }

        /// <summary>
        /// The password is held as plain text in memory, the same as every other setting here.
        /// </summary>
        private string _signingCertPassword = "";
        /// <summary>
        /// Gets or sets the password of the PKCS#12 file used to sign SCVP requests when <see cref="Sign"/> is set to true.
        /// </summary>
        public string SigningCertPassword
        {
            get { return _signingCertPassword; }
            set { _signingCertPassword = value; }
        }

        private bool _useSslClientCert;
        /// <summary>
        /// Gets or sets a value indicating whether a client certificate is to be used for authentication when connecting to the SCVP server.
        /// Setting to true requires setting the <see cref="SslClientCert" /> and <see cref="SslClientCertPassword"/>.
        /// <para>Default value is false.</para>
        /// </summary>
        public bool UseSslClientCert
        {
            get { return _useSslClientCert; }
            set { _useSslClientCert = value; }
        }

        private string _sslClientCert = "";
        /// <summary>
        /// Gets or sets the client certificate PKCS#12 file used when connecting to the SCVP server when <see cref="UseSslClientCert"/> is set to true.
        /// </summary>
        public string SslClientCert
        {
            get
            { 
                // Same marker expansion as SigningCert, so both certificate paths keep one stored
                // form.
                string value = (_sslClientCert ?? "").Trim();
                if (value.IndexOf("%PIVCHECK%") == 0)
                    value = value.Replace("%PIVCHECK%", Directories.AppDir);
                return value;
            }
            set
            {
                // Same relative-path storage as the SigningCert setter.
                string appDir = Directories.AppDir;
                value = (value ?? "").Trim();
                if (value.IndexOf(appDir) == 0)
                    value = value.Replace(appDir, "%PIVCHECK%");
                _sslClientCert = value;
            }
        }

        private string _sslClientCertPassword = "";
        /// <summary>
        /// Gets or sets the client certificate PKCS#12 file's password used when connecting to the SCVP server when <see cref="UseSslClientCert"/> is set to true.
        /// </summary>
        public string SslClientCertPassword
        {
            get { return _sslClientCertPassword; }
            set { _sslClientCertPassword = value; }
        }

        private bool _useNonce;
        /// <summary>
        /// Gets or sets a value indicating whether a nonce is used with SCVP requests.
        /// <para>Default value is false.</para>
        /// </summary>
        public bool UseNonce
        {
            get { return _useNonce; }
            set { _useNonce = value; }
        }

        /// <summary>
        /// The list itself cannot be replaced, only its contents changed, so every holder of this
        /// config shares one list.
        /// </summary>
        private readonly IList<string> _wantBacks = new List<string>();
        /// <summary>
        /// Gets a list of wanted back values to be included in all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>See section 3.9 of RFC 5055 for a list of OIDs which may be included.</para>
        /// </summary>
        public IList<string> WantBacks
        {
            get { return _wantBacks; }
        }

        private readonly IList<string> _checks = new List<string>();
        /// <summary>
        /// Gets a list of checks to be included in all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// </summary>
        public IList<string> Checks
        {
            get { return _checks; }
        }

        private readonly IList<string> _userPolicySet = new List<string>();
        /// <summary>
        /// Gets a user policy set to be included in all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// </summary>
        public IList<string> UserPolicySet
        {
            get { return _userPolicySet; }
        }

        private bool _inhibitPolicyMapping;
        /// <summary>
        /// Gets or sets a value determining the validation policy inhibit policy mapping value for all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>Default value is false.</para>
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool InhibitPolicyMapping
        {
            get { return _inhibitPolicyMapping; }
            set { _inhibitPolicyMapping = value; }
        }

        private bool _requireExplicitPolicy;
        /// <summary>
        /// Gets or sets a value determining the validation policy require explicit policy value for all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>Default value is false.</para>
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool RequireExplicitPolicy
        {
            get { return _requireExplicitPolicy; }
            set { _requireExplicitPolicy = value; }
        }

        private bool _inhibitAnyPolicy;
        /// <summary>
        /// Gets or sets a value determining the validation policy inhibit any policy value for all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>Default value is false.</para>
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool InhibitAnyPolicy
        {
            get { return _inhibitAnyPolicy; }
            set { _inhibitAnyPolicy = value; }
        }

        /// <summary>
        /// A read-only reference like the other lists, so anchors are added to it in place.
        /// </summary>
        private readonly IList<string> _trustAnchors = new List<string>();
        /// <summary>
        /// Gets a list of additional trust anchors to be included (e.g. dynamically) in all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public IList<string> TrustAnchors
        {
            get { return _trustAnchors; }
        }

        private bool _validateScvpSignature = true;
        /// <summary>
        /// Gets or sets whether the SCVP response signature (and certificate chain built for the signing certificate) should be
        /// checked or not. Default value is true.
        /// </summary>
        public bool ValidateScvpSignature
        {
            get { return _validateScvpSignature; }
            set { _validateScvpSignature = value; }
        }

        /// <summary>
        /// This is the default validation policy ID, used until a caller sets another value.
        /// </summary>
        private string _validationPolicyId = "1.3.6.1.5.5.7.19.1";
        /// <summary>
        /// Gets or sets the Validation Policy ID (ValPolId) all SCVP requests sent by <see cref="ScvpPlugin"/>.
        /// <para>Also known as the "Key Purpose OID" for standard SCVP servers (i.e. <i>not</i> supporting SCVP SPARTA extension).</para>
        /// <para>See RFC 5280 section 4.2.1.12 for supported key purpose Ids.</para>
        /// </summary>
        public string ValidationPolicy
        {
            get { return _validationPolicyId; }
            set { _validationPolicyId = value; }
        }

        private bool _includeUserPolicySet;
        /// <summary>
        /// Gets or sets whether the SCVP request will include the <see cref="UserPolicySet" /> in the validation policies.
        /// Setting to true assumes a user policy set has been added to the <see cref="UserPolicySet" /> collection.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool IncludeUserPolicySet
        {
            get { return _includeUserPolicySet; }
            set { _includeUserPolicySet = value; }
        }

        private bool _includeInhibitPolicyMapping;
        /// <summary>
        /// Gets or sets whether the SCVP request will include the <see cref="InhibitPolicyMapping" /> in the validation policies.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool IncludeInhibitPolicyMapping
        {
            get { return _includeInhibitPolicyMapping; }
            set { _includeInhibitPolicyMapping = value; }
        }

        private bool _includeRequireExplicitPolicy;
        /// <summary>
        /// Gets or sets whether the SCVP request will include the <see cref="RequireExplicitPolicy" /> in the validation policies.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool IncludeRequireExplicitPolicy
        {
            get { return _includeRequireExplicitPolicy; }
            set { _includeRequireExplicitPolicy = value; }
        }

        private bool _includeInhibitAnyPolicy;
        /// <summary>
        /// Gets or sets whether the SCVP request will include the <see cref="InhibitAnyPolicy" /> in the validation policies.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool IncludeInhibitAnyPolicy
        {
            get { return _includeInhibitAnyPolicy; }
            set { _includeInhibitAnyPolicy = value; }
        }

        private bool _includeTrustAnchors;
        /// <summary>
        /// Gets or sets whether the SCVP request will include the <see cref="TrustAnchors" /> in the validation policies.
        /// Setting to true assumes a trust anchors list has been added to the <see cref="TrustAnchors" /> collection.
        /// <para>Only used when connecting to an SCVP server that supports SCVP Certification Path Construction and Validation Policies (SPARTA extension).</para>
        /// </summary>
        public bool IncludeTrustAnchors
        {
            get { return _includeTrustAnchors; }
            set { _includeTrustAnchors = value; }
        }

        /// <summary>
        /// The value is in seconds, and this class checks no range, so zero or a negative number is
        /// stored as given.
        /// </summary>
        private int _timeout = 5;
        /// <summary>
        /// Gets or sets the configuration value determining the number of seconds to wait before an SCVP connection times out.
        /// </summary>
        public int Timeout
        {
            get { return _timeout; }
            set { _timeout = value; }
        }

        private string _requestorText = "";
        /// <summary>
        /// Gets or sets uninterpreted text inserted by SCVP as a call parameter when sending a request to the SCVP server.
        /// </summary>
        public string RequestorText
        {
            get { return _requestorText; }
            set { _requestorText = value; }
        }
    }
}
