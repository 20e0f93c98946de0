using System;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace EvsatorApplicationFramework.Tests
{
    /// <summary>Makes card authentication certificates with the SAN entries a PIV card carries.</summary>
    internal static class TestCertificates
    {
        private static AsymmetricCipherKeyPair _keyPair;

        public static X509Certificate CardAuthentication(byte[] fascn, string uuid)
        {
            if (_keyPair == null)
            {
                var generator = new RsaKeyPairGenerator();
                generator.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
                _keyPair = generator.GenerateKeyPair();
            }
            var names = new System.Collections.Generic.List<GeneralName>();
            if (fascn != null)
                names.Add(new GeneralName(GeneralName.OtherName, new DerSequence(
                    new DerObjectIdentifier("2.16.840.1.101.3.6.6"), new DerTaggedObject(true, 0, new DerOctetString(fascn)))));
            if (uuid != null)
                names.Add(new GeneralName(GeneralName.UniformResourceIdentifier, "urn:uuid:" + uuid));

            var gen = new X509V3CertificateGenerator();
            gen.SetSerialNumber(BigInteger.One);
            gen.SetIssuerDN(new X509Name("CN=Test CA"));
            gen.SetSubjectDN(new X509Name("CN=Card Authentication"));
            gen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            gen.SetNotAfter(DateTime.UtcNow.AddYears(1));
            gen.SetPublicKey(_keyPair.Public);
            gen.AddExtension(X509Extensions.SubjectAlternativeName, false, new GeneralNames(names.ToArray()));
            return gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", _keyPair.Private));
        }
    }
}
