using System;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.X509;

namespace TorriBex.Utility
{
    /// <summary>
    /// Reads X.509 certificate extensions.
    /// </summary>
    public static class X509ExtensionParser
    {
        /// <summary>
        /// Returns the Authority Information Access locations of a DER certificate, each as
        /// "OCSP: url" or "CA Issuers: url"; null when the extension is absent.
        /// </summary>
        public static List<string> ParseAuthorityInfoAccess(byte[] rawCert)
        {
            if (rawCert == null)
                throw new ArgumentNullException("rawCert");

            X509Certificate certificate = new X509CertificateParser().ReadCertificate(rawCert);
            Asn1OctetString value = certificate.GetExtensionValue(X509Extensions.AuthorityInfoAccess);
            if (value == null)
                return null;

            AuthorityInformationAccess aia = AuthorityInformationAccess.GetInstance(
                Asn1Object.FromByteArray(value.GetOctets()));
            List<string> locations = new List<string>();
            foreach (AccessDescription description in aia.GetAccessDescriptions())
            {
                string method = description.AccessMethod.Equals(AccessDescription.IdADOcsp) ? "OCSP"
                    : description.AccessMethod.Equals(AccessDescription.IdADCAIssuers) ? "CA Issuers"
                    : description.AccessMethod.Id;
                locations.Add(method + ": " + description.AccessLocation.Name.ToString());
            }

            return locations;
        }
    }
}
