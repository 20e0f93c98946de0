/*
 * Holds a mutable set of certificate-checking settings: on/off switches, an integer timeout, a
 * model choice and lists of OCSP, policy and SCVP entries. Most properties plainly read and write
 * a private field, but the collection properties differ: some copy on both read and write, some
 * copy only on write, and one shares its list directly. Two getters change stored state when read:
 * OcspList may append an entry and PkiModel may rewrite the model. The CRL folder paths are not
 * stored; they are worked out from the application data directory on every read.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;

using Evsator.Application.Framework;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    [Obfuscation]
    public class PKIConfigInfo
    {
        /// <summary>
        /// Only three switches start as true (EnforceChuidExpirationNesting,
        /// EnforceCriticalKeyUsageExtension and IgnoreEndRevocationUnknown); every other switch
        /// starts as false by C# default.
        /// </summary>
        private bool _EnforceChuidExpirationNesting = true;
        private bool _EnforceCriticalKeyUsageExtension = true;
        private bool _AllowUnknownCertificateAuthority;
        private bool _IgnoreCertificateAuthorityRevocationUnknown;
        private bool _IgnoreEndRevocationUnknown = true;
        private bool _SaveFaultyCertificatePaths;
        private bool _IgnoreCtlSignerRevocationUnknown;
        private bool _IgnoreCtlTimeNotValid;
        private bool _IgnoreInvalidBasicConstraints;
        private bool _IgnoreInvalidName;
        private bool _IgnoreInvalidPolicy;
        private bool _IgnoreRootRevocationUnknown;
        private bool _IgnoreTimeNotNested;
        private bool _IgnoreTimeNotValid;
        private bool _IgnoreWrongUsage;
        private bool _UseStrictAKIDChaining;
        private bool _UseStrictNameChaining;
        private bool checkOptionalCertificates;
        private bool checkSigningCertificates;

        /// <summary>
        /// Backs OcspList, whose getter can add to this list, so its contents can grow after a read
        /// even if nothing was set.
        /// </summary>
        private IList<OcspConfigInfo> _PKIAddressList = new List<OcspConfigInfo>();
        private IList<PolicyConfigInfo> _PolicyList = new List<PolicyConfigInfo>();
        private IList<ScvpConfig> _ScvpList = new List<ScvpConfig>();
        private IList<PolicyConfigInfo> _CertificatePolicyList = new List<PolicyConfigInfo>();
        
        /// <summary>
        /// PkiModel never hands back OcspOnly, so this default is also what readers see after
        /// OcspOnly is set.
        /// </summary>
        private PKIModels _PKIModel = PKIModels.CpvPlusOcsp;

        /// <summary>
        /// Used as the name of the entry OcspList appends when no stored entry reports AiaLookup.
        /// </summary>
        public const string LookupAiaText = "Lookup AIA";
        /// <summary>
        /// No range check is made on set, so zero or negative values are stored as given.
        /// </summary>
        private int _URLRetrievalTimeout = 60;

        public int URLRetrievalTimeout
        {
            get
            {
                return _URLRetrievalTimeout;
            }
            set
            {
                _URLRetrievalTimeout = value;
            }
        }

        public bool AllowUnknownCA
        {
            get
            {
                return _AllowUnknownCertificateAuthority;
            }
            set
            {
                _AllowUnknownCertificateAuthority = value;
            }
        }

        /// <summary>
        /// The getter returns the stored list itself, so callers can edit it in place. The setter
        /// instead copies what it is given.
        /// </summary>
        public IList<PolicyConfigInfo> CertificatePolicyList
        {
            get
            {
                return _CertificatePolicyList;
            }
            set
            {
                // A null or empty value leaves a new empty list rather than a null, so readers can
                // always enumerate the result.
                _CertificatePolicyList = new List<PolicyConfigInfo>();
                if ((value != null) && (value.Count > 0))
                    _CertificatePolicyList = new List<PolicyConfigInfo>(value);
            }
        }

        /// <summary>
        /// Built again on every read from Directories.DataDir, so the path follows any change to
        /// that directory. For a data directory "D", Path.Combine gives "D" joined with "crldps".
        /// </summary>
        public string CrlDistributionPointFolder
        {
            get
            {
                return Path.Combine(Directories.DataDir, "crldps");
            }
        }

        /// <summary>
        /// Worked out the same way as CrlDistributionPointFolder, only under "crls".
        /// </summary>
        public string CrlFolder
        {
            get
            {
                return Path.Combine(Directories.DataDir, "crls");
            }
        }

        public bool EnforceChuidExpirationNesting
        {
            get
            {
                return _EnforceChuidExpirationNesting;
            }
            set
            {
                _EnforceChuidExpirationNesting = value;
            }
        }

        public bool EnforceCriticalKeyUsageExtension
        {
            get
            {
                return _EnforceCriticalKeyUsageExtension;
            }
            set
            {
                _EnforceCriticalKeyUsageExtension = value;
            }
        }

        public bool IgnoreCARevocationUnknown
        {
            get
            {
                return _IgnoreCertificateAuthorityRevocationUnknown;
            }
            set
            {
                _IgnoreCertificateAuthorityRevocationUnknown = value;
            }
        }

        public bool IgnoreCtlSignerRevocationUnknown
        {
            get
            {
                return _IgnoreCtlSignerRevocationUnknown;
            }
            set
            {
                _IgnoreCtlSignerRevocationUnknown = value;
            }
        }

        public bool IgnoreCtlTimeNotValid
        {
            get
            {
                return _IgnoreCtlTimeNotValid;
            }
            set
            {
                _IgnoreCtlTimeNotValid = value;
            }
        }

        public bool IgnoreEndRevocationUnknown
        {
            get
            {
                return _IgnoreEndRevocationUnknown;
            }
            set
            {
                _IgnoreEndRevocationUnknown = value;
            }
        }

        public bool IgnoreInvalidBasicConstraints
        {
            get
            {
                return _IgnoreInvalidBasicConstraints;
            }
            set
            {
                _IgnoreInvalidBasicConstraints = value;
            }
        }

        public bool IgnoreInvalidName
        {
            get
            {
                return _IgnoreInvalidName;
            }
            set
            {
                _IgnoreInvalidName = value;
            }
        }

        public bool IgnoreInvalidPolicy
        {
            get
            {
                return _IgnoreInvalidPolicy;
            }
            set
            {
                _IgnoreInvalidPolicy = value;
            }
        }

        public bool IgnoreRootRevocationUnknown
        {
            get
            {
                return _IgnoreRootRevocationUnknown;
            }
            set
            {
                _IgnoreRootRevocationUnknown = value;
            }
        }

        public bool IgnoreTimeNotNested
        {
            get
            {
                return _IgnoreTimeNotNested;
            }
            set
            {
                _IgnoreTimeNotNested = value;
            }
        }

        public bool IgnoreTimeNotValid
        {
            get
            {
                return _IgnoreTimeNotValid;
            }
            set
            {
                _IgnoreTimeNotValid = value;
            }
        }

        public bool IgnoreWrongUsage
        {
            get
            {
                return _IgnoreWrongUsage;
            }
            set
            {
                _IgnoreWrongUsage = value;
            }
        }

        /// <summary>
        /// Reading this property can change stored state as well as return it.
        /// </summary>
        public IList<OcspConfigInfo> OcspList
        {
            get
            {
                // The loop visits every entry even after a match is found. The flag only records
                // whether any entry has AiaLookup set.
                bool flag = false;
                foreach (OcspConfigInfo i in _PKIAddressList)
                    if (i.AiaLookup)
                        flag = true;
                if (!flag)
                    _PKIAddressList.Add(new OcspConfigInfo(LookupAiaText, false, false, false, true, 5));
                // Returns a copy, so adding or removing items in the result leaves the stored list
                // unchanged. Changes to the entries themselves are still shared.
                return new List<OcspConfigInfo>(_PKIAddressList);
            }
            set
            {
                // Copies the caller's list. The value must not be null, because the List copy
                // constructor throws ArgumentNullException on null. No AIA entry is added here;
                // that only happens on the next read.
                _PKIAddressList = new List<OcspConfigInfo>(value);
            }
        }

        /// <summary>
        /// Copies on both read and write, unlike CertificatePolicyList, so edits to the returned
        /// list never reach the stored one.
        /// </summary>
        public IList<PolicyConfigInfo> PolicyList
        {
            get
            {
                return new List<PolicyConfigInfo>(_PolicyList);
            }
            set
            {
                // A null value throws ArgumentNullException from the List copy constructor.
                _PolicyList = new List<PolicyConfigInfo>(value);
            }
        }

        public PKIModels PkiModel
        {
            get
            {
                // An OcspOnly model is rewritten to CpvPlusOcsp, and the change is saved in the
                // field. So if OcspOnly is set and then read, the reader gets CpvPlusOcsp and
                // keeps getting it.
                if (_PKIModel == PKIModels.OcspOnly)
                    _PKIModel = PKIModels.CpvPlusOcsp;
                return _PKIModel;
            }
            set
            {
                _PKIModel = value;
            }
        }

        public bool SaveFaultyCertificatePaths
        {
            get
            {
                return _SaveFaultyCertificatePaths;
            }
            set
            {
                _SaveFaultyCertificatePaths = value;
            }
        }

        /// <summary>
        /// Unlike the other list properties, neither the getter nor the setter copies. The caller
        /// and this object share one list, and a null can be stored.
        /// </summary>
        public IList<ScvpConfig> ScvpList
        {
            get
            {
                return _ScvpList;
            }
            set
            {
                _ScvpList = value;
            }
        }

        public bool UseStrictAKIDChaining
        {
            get
            {
                return _UseStrictAKIDChaining;
            }
            set
            {
                _UseStrictAKIDChaining = value;
            }
        }

        public bool UseStrictNameChaining
        {
            get
            {
                return _UseStrictNameChaining;
            }
            set
            {
                _UseStrictNameChaining = value;
            }
        }

        public bool CheckOptionalCertificates
        {
            get
            {
                return checkOptionalCertificates;
            }
            set
            {
                checkOptionalCertificates = value;
            }
        }

        public bool CheckSigningCertificates
        {
            get
            {
                return checkSigningCertificates;
            }
            set
            {
                checkSigningCertificates = value;
            }
        }
    }
}
