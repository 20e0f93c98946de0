/*
 * Extension methods that give an RSA provider for a certificate's key. The public one returns a
 * new provider loaded with parameters from Crypt32.GetCertPublicKey, which the caller owns; the
 * private one always throws NotSupportedException.
 */
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;

namespace TorriBex.Cryptography {
    public static class X509Certificate2Ext {
        public static RSACryptoServiceProvider GetPublicCryptoProvider(this X509Certificate2 cert) {
            RSACryptoServiceProvider csp = new RSACryptoServiceProvider();
            RSAParameters pubKeyParams = new RSAParameters();
            Crypt32.GetCertPublicKey(cert, out pubKeyParams);
            csp.ImportParameters(pubKeyParams);
            return csp;
        }

        public static RSACryptoServiceProvider GetPrivateCryptoProvider(this X509Certificate2 cert) {
            throw new System.NotSupportedException();
        }
    }
}
