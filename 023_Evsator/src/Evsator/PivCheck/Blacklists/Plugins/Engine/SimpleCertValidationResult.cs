/*
 * Mutable holder of a chain validation outcome, filled by the PKI engines. It keeps the validated
 * certificate, the built chain as BouncyCastle certificates with the end entity first, and the
 * earliest CRL nextUpdate. IssuerCertificate is read off the chain at position 1. The copy
 * constructor copies the certificate and the chain elements, while NextUpdate keeps its default.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// Simple "POCO" implementation of <see cref="ICertValidationResult"/>
    /// </summary>
    public class SimpleCertValidationResult: ICertValidationResult
    {
        #region Private, Protected Variables

        private X509Certificate certificate;
        private readonly X509CertificateParser certificateParser = new X509CertificateParser();
        private readonly IList<X509Certificate> certificateChain = new List<X509Certificate>();
        /// <summary>
        /// DateTime.MaxValue means no CRL nextUpdate was recorded; CapiPkiEngine overwrites it, and
        /// RsaPkiEngine leaves it unchanged.
        /// </summary>
        private DateTime nextUpdate = DateTime.MaxValue;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Default Constructor.
        /// </summary>
        public SimpleCertValidationResult()
        {
        }

        public SimpleCertValidationResult(ICertValidationResult other)
        {
            if (other != null)
            {
                certificate = other.Certificate;
                // Elements are added to this instance's own list, so later changes to other's list
                // are not reflected; the certificate objects themselves are shared.
                foreach (var element in other.CertificateChain) certificateChain.Add(element);
            }
        }

        #endregion

        #region ICertValidationResult Members

        public X509Certificate Certificate
        {
            get
            {
                return certificate;
            }
            set
            {
                certificate = value;
            }
        }

        public Byte[] CertificateBytes
        {
            get
            {
                if (certificate == null) return null;
                return certificate.GetEncoded();
            }
            set
            {
                certificate = null;
                if (value != null && value.Length > 0)
                {
                    certificate = certificateParser.ReadCertificate(value);
                }
            }
        }

        /// <summary>
        /// The property is read-only but the list is mutable: the engines fill it by calling Add on
        /// the returned list.
        /// </summary>
        public IList<X509Certificate> CertificateChain
        {
            get
            {
                return certificateChain;
            }
        }

        public X509Certificate IssuerCertificate
        {
            get 
            {
                // A chain of zero or one certificate, such as a lone self-signed one, has no
                // issuer entry.
                if (certificateChain.Count <= 1) return null;
                return certificateChain[1];
            }
        }

        public Byte[] IssuerCertificateBytes
        {
            get
            {
                // Returns null whenever IssuerCertificate does; otherwise the issuer is
                // DER-encoded into a new array.
                if (IssuerCertificate == null) return null;
                return IssuerCertificate.GetEncoded();
            }
        }

        public DateTime NextUpdate
        {
            get
            {
                return nextUpdate;
            }
            set
            {
                nextUpdate = value;
            }
        }

        #endregion
    }
}
