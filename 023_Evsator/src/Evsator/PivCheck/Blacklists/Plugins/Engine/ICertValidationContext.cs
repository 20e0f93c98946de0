/*
 * Carries the inputs for one chain validation: the certificate as raw bytes and as a parsed
 * object, the required policies and key purposes, flags, and a retrieval timeout.
 */
using System.Collections.Generic;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    public interface ICertValidationContext
    {
        byte[] CertificateBytes { get; set; }
        X509Certificate Certificate { get; set; }
        IList<string> CertificatePolicies { get; set; }
        IList<string> ExtendedKeyUsageKeyPurposes { get; set; }
        PKIFlags Flags { get; set; }
        int URLRetrievalTimeout { get; set; }
    }
}
