using System.Collections;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Pkix;
using Org.BouncyCastle.Utilities.Collections;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Path checker that removes the 'unhandled' status of the extended key usage extension if 
    /// every extended key usage is a common one or one of the OIDs listed in the constructor
    /// </summary>
    internal class PkiPluginPkixCertPathChecker : PkixCertPathChecker
    {
        private readonly IList<string> extendedKeyUsages;

        /// <summary>
        /// Constructor
        /// </summary>
        public PkiPluginPkixCertPathChecker()
            : this(new List<string>())
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>   
        /// <param name="extendedKeyUsages">OIDs that qualify extended key usages to 
        /// allow the <see cref="Check"/> function to remove the 'unhandled' status of the extended key usage
        /// extension.  Every extended key usage from the certificate must be a common one or one of these OIDs
        /// to have the 'unhandled' status removed.</param>
        public PkiPluginPkixCertPathChecker(IEnumerable<string> extendedKeyUsages)
        {
            this.extendedKeyUsages = new List<string>(extendedKeyUsages);
        }

        /// <summary>
        /// Called after any extension found in the certificate is processed.  Removes the 
        /// 'unhandled extension' status for the extended key usage extension (which is
        /// never handled by BouncyCastle) if the list of extended key usages is only one of a range
        /// of common key usages.
        /// </summary>
        public override void Check(X509Certificate cert, ISet unresolvedCritExts)
        {         
            // iterate over a copy of the set which is only for sanity regarding
            // concurrent modification
            foreach (var oid in new ArrayList(unresolvedCritExts))
            {
                if (oid.Equals(X509Extensions.ExtendedKeyUsage.Id))
                {
                    IList extOids = new ArrayList(cert.GetExtendedKeyUsage());

                    // straightforward common key usage OIDs
                    extOids.Remove(KeyPurposeID.IdKPClientAuth.Id);
                    extOids.Remove(KeyPurposeID.IdKPCodeSigning.Id);
                    extOids.Remove(KeyPurposeID.IdKPEmailProtection.Id);
                    extOids.Remove(KeyPurposeID.IdKPIpsecEndSystem.Id);
                    extOids.Remove(KeyPurposeID.IdKPIpsecTunnel.Id);
                    extOids.Remove(KeyPurposeID.IdKPIpsecUser.Id);
                    extOids.Remove(KeyPurposeID.IdKPOcspSigning.Id);
                    extOids.Remove(KeyPurposeID.IdKPServerAuth.Id);
                    extOids.Remove(KeyPurposeID.IdKPSmartCardLogon.Id);
                    extOids.Remove(KeyPurposeID.IdKPTimeStamping.Id);

                    // 'smart card login' can be ID_KP_SMARTCARDLOGON or Microsoft's ID_KP_SCLOGON but
                    // ID_KP_SMARTCARDLOGON is usually used
                    extOids.Remove(KeyPurposeID.IdKPSmartCardLogon.Id);

                    foreach (string extendedKeyUsageOid in extendedKeyUsages)
                    {
                        extOids.Remove(extendedKeyUsageOid);
                    }

                    if (extOids.Count == 0)
                    {
                        ((HashSet)unresolvedCritExts).Remove(oid);
                    }

                }
            }
        }

        /// <summary>
        /// Returns the supported extensions
        /// </summary>
        /// <returns>Extended key usage OID from X509Extensions</returns> 
        public override ISet GetSupportedExtensions()
        {
            var extensions = new HashSet();
            extensions.Add(X509Extensions.ExtendedKeyUsage.Id);

            return extensions;
        }

        /// <summary>
        /// Does nothing
        /// </summary>
        public override void Init(bool forward)
        {
        }

        /// <summary>
        /// Returns whether this path checker supports forward checking
        /// </summary>
        /// <returns>Always true</returns>
        public override bool IsForwardCheckingSupported()
        {
            return true;
        }
    }

}
