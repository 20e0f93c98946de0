using System;
using System.IO;
using System.Net;
using System.Threading;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using TorriBex.Data.Certificates;
using TorriBex.Net.OCSP;
using Xunit;
using CrlReason = TorriBex.Data.Certificates.CrlReason;

namespace TorriBex.Tests
{
    public class OcspClientTests
    {
        private static AsymmetricCipherKeyPair NewKey()
        {
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
            return generator.GenerateKeyPair();
        }

        private static X509Certificate Issue(string subject, AsymmetricKeyParameter key, X509Name issuer, AsymmetricKeyParameter signer, long serial, string ocspUrl, bool ocspSigning = false)
        {
            var generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(BigInteger.ValueOf(serial));
            generator.SetSubjectDN(new X509Name(subject));
            generator.SetIssuerDN(issuer ?? new X509Name(subject));
            generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            generator.SetNotAfter(DateTime.UtcNow.AddDays(30));
            generator.SetPublicKey(key);
            if (ocspUrl != null)
                generator.AddExtension(X509Extensions.AuthorityInfoAccess, false,
                    new AuthorityInformationAccess(AccessDescription.IdADOcsp, new GeneralName(GeneralName.UniformResourceIdentifier, ocspUrl)));
            if (ocspSigning)
                generator.AddExtension(X509Extensions.ExtendedKeyUsage, false, new ExtendedKeyUsage(KeyPurposeID.IdKPOcspSigning));
            return generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", signer));
        }

        private static string FreeUrl()
        {
            var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            return url;
        }

        /// <summary>Runs check while a responder at url answers the first OCSP request with what answer gives for it.</summary>
        private static void Responding(string url, Func<OcspReq, byte[]> answer, Action check)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add(url);
            listener.Start();
            var responder = new Thread(() =>
            {
                var context = listener.GetContext();
                byte[] body = answer(new OcspReq(new BinaryReader(context.Request.InputStream).ReadBytes((int)context.Request.ContentLength64)));
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            });
            responder.Start();
            try
            {
                check();
            }
            finally
            {
                responder.Join(10000);
                listener.Close();
            }
        }

        [Fact]
        public void ResponderNamedInTheCertificatesAiaReportsItRevoked()
        {
            var caKey = NewKey();
            var ca = Issue("CN=Test CA", caKey.Public, null, caKey.Private, 1, null);
            string url = FreeUrl();
            var card = Issue("CN=Card", NewKey().Public, ca.SubjectDN, caKey.Private, 77, url);
            BigInteger asked = null;

            Responding(url, request =>
            {
                var generator = new BasicOcspRespGenerator(caKey.Public);
                foreach (Req one in request.GetRequestList())
                {
                    asked = one.GetCertID().SerialNumber;
                    generator.AddResponse(one.GetCertID(), new RevokedStatus(DateTime.UtcNow.AddHours(-2), (int)CrlReason.KeyCompromise));
                }
                var basic = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", caKey.Private), new[] { ca }, DateTime.UtcNow);
                return new OCSPRespGenerator().Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
            }, () =>
            {
                OcspStatus status = OCSPClient.CheckOCSPFromCert(card.GetEncoded(), ca.GetEncoded(), 10, OCSPUrlType.HTTP);

                Assert.Equal(BigInteger.ValueOf(77), asked);
                Assert.Equal(OcspResponseStatus.Successful, status.ResponseStatus);
                Assert.Equal(OcspCertificateStatus.Revoked, status.CertificateStatus);
                Assert.Equal(CrlReason.KeyCompromise, status.RevocationReason);
            });
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void GoodStatusSignedByAKeyTheIssuerNeverCertifiedIsRefused(bool embedSigner)
        {
            var caKey = NewKey();
            var ca = Issue("CN=Test CA", caKey.Public, null, caKey.Private, 1, null);
            string url = FreeUrl();
            var card = Issue("CN=Card", NewKey().Public, ca.SubjectDN, caKey.Private, 79, url);
            var otherKey = NewKey();
            var other = Issue("CN=Test Responder", otherKey.Public, ca.SubjectDN, otherKey.Private, 2, null, true);

            Responding(url, request =>
            {
                var generator = new BasicOcspRespGenerator(otherKey.Public);
                foreach (Req one in request.GetRequestList())
                    generator.AddResponse(one.GetCertID(), CertificateStatus.Good);
                var basic = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", otherKey.Private), embedSigner ? new[] { other } : null, DateTime.UtcNow);
                return new OCSPRespGenerator().Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
            }, () =>
            {
                Assert.Throws<OCSPException>(() => OCSPClient.CheckOCSPFromCert(card.GetEncoded(), ca.GetEncoded(), 10, OCSPUrlType.HTTP));
            });
        }

        [Fact]
        public void BusyResponderGivesTryLaterWithNoCertificateStatus()
        {
            var caKey = NewKey();
            var ca = Issue("CN=Test CA", caKey.Public, null, caKey.Private, 1, null);
            string url = FreeUrl();
            var card = Issue("CN=Card", NewKey().Public, ca.SubjectDN, caKey.Private, 78, url);

            // A non-successful answer carries no response body.
            Responding(url, request => new OCSPRespGenerator().Generate(OCSPRespGenerator.TryLater, null).GetEncoded(), () =>
            {
                OcspStatus status = OCSPClient.CheckOCSPFromCert(card.GetEncoded(), ca.GetEncoded(), 10, OCSPUrlType.HTTP);

                Assert.Equal(OcspResponseStatus.TryLater, status.ResponseStatus);
                Assert.Equal(OcspCertificateStatus.Unknown, status.CertificateStatus);
            });
        }
    }
}
