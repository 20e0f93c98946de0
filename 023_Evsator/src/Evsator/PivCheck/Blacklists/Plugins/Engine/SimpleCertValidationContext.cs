/*
 * Mutable holder of the inputs for a chain validation. It holds the certificate (set either as a
 * BouncyCastle object or as encoded bytes), certificate policies, extended key usage purposes,
 * flags and a URL retrieval timeout in seconds. The copy constructor copies the certificate,
 * policies, flags and timeout from another context, while the key usage purposes start empty.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// Simple, plain old CLR object implementation of
    /// <see cref="ICertValidationContext"/>
    /// </summary>
    public class SimpleCertValidationContext: ICertValidationContext
    {
        private X509Certificate certificate;
        private PKIFlags flags;
        private readonly X509CertificateParser certificateParser = new X509CertificateParser();
        private IList<String> certificatePolicies = new List<String>();
        private IList<String> ekuKeyPurposes = new List<String>();

        /// <summary>
        /// Default constructor.
        /// </summary>
        public SimpleCertValidationContext()
        {
            // 60 seconds by default; CapiPkiEngine turns this value into the chain policy's URL
            // retrieval timeout.
            URLRetrievalTimeout = 60;
        }

        public SimpleCertValidationContext(ICertValidationContext other)
        {
            // With a null other, the result is a null certificate, empty policies, flags 0 and the
            // 60-second timeout.
            Certificate = other != null ? other.Certificate : null;
            CertificatePolicies = other != null ? other.CertificatePolicies : null;
            Flags = other != null ? other.Flags : 0;
            URLRetrievalTimeout = other != null ? other.URLRetrievalTimeout : 60;
        }

        #region ICertValidationContext Members

        public X509Certificate Certificate
        {
            get { return certificate; }
            set { certificate = value; }
        }

        public Byte[] CertificateBytes
        {
            get
            {
                if (certificate == null) return null;
                // Re-encodes the certificate on every read, returning a new array each time.
                return certificate.GetEncoded();
            }
            set
            {
                // A null or empty array clears the certificate instead of being parsed.
                certificate = null;
                if (value != null && value.Length > 0)
                {
                    certificate = certificateParser.ReadCertificate(value);
                }
            }
        }

        public IList<String> CertificatePolicies
        {
            get { return certificatePolicies; }
            set 
            { 
                // Copies the incoming list, so later changes to the caller's list are not seen
                // here. Null becomes an empty list, so the getter never returns null.
                certificatePolicies = new List<String>();
                if (value != null && value.Count > 0)
                {
                    certificatePolicies = new List<String>(value);
                }
            }
        }

        public IList<String> ExtendedKeyUsageKeyPurposes
        {
            get { return ekuKeyPurposes; }
            set
            {
                // Same copying rule as CertificatePolicies: null or empty input leaves an empty
                // list.
                ekuKeyPurposes = new List<String>();
                if (value != null && value.Count > 0)
                {
                    ekuKeyPurposes = new List<String>(value);
                }
            }
        }

        public PKIFlags Flags
        {
            get { return flags; }
            set { flags = value; }
        }

        public Int32 URLRetrievalTimeout { get; set; }

        #endregion
    }
}
