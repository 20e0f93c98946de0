/*
 * Holds a chain validation's output: the certificate in parsed and raw form, the built chain, its
 * issuer, and NextUpdate, of which only three can be set.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    public interface ICertValidationResult
    {
        Org.BouncyCastle.X509.X509Certificate Certificate { get; set; }
        byte[] CertificateBytes { get; set; }
        IList<X509Certificate> CertificateChain { get; }
        X509Certificate IssuerCertificate { get; }
        byte[] IssuerCertificateBytes { get; }

        DateTime NextUpdate { get; set; }
    }
}
