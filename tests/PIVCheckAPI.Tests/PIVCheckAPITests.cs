using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using Evsator.Application.Framework;
using Evsator.PIVCheckAPI;
using EvsatorCommonsSmartCards.Tests;
using LicenseServerStandIn;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using PacsServiceStandIn;
using PkiPlugin.Tests;
using ScvpServerStandIn;
using Xunit;
using LicenseException = Evsator.PIVCheckAPI.LicenseException;
using NonAuthenticCardException = Evsator.PIVCheckAPI.NonAuthenticCardException;

namespace PIVCheckAPI.Tests
{
    public class PIVCheckAPITests
    {
        private const string Reader = "Stand-in Reader 0";

        /// <summary>A manager made as PIVCheckAPICore makes it, once its licence check has passed.</summary>
        private static T Manager<T>(string name, params object[] args)
        {
            var type = typeof(PIVCheckAPICore).Assembly.GetType("Evsator.PIVCheckAPI." + name);
            return (T)Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, args, null);
        }

        /// <summary>As PIVCheckAPICore.Dispose: the card context's monitor thread ends.</summary>
        private static void Dispose(object manager)
        {
            manager.GetType().GetMethod("Dispose").Invoke(manager, null);
        }

        [Fact]
        public void TheCoreRefusesAMissingOrMalformedKeyAndTheLicenceServerRefusesADownload()
        {
            string systemId = PIVCheckAPICore.SystemID;
            Assert.False(string.IsNullOrEmpty(systemId));
            Assert.Throws<LicenseException>(() => new PIVCheckAPICore(null));
            Assert.Contains("is invalid", Assert.Throws<LicenseException>(() => new PIVCheckAPICore("ABCDEFGHIJKLMNOPQRST")).Message);

            var server = new LicenseServer(0).Start();
            var proxy = WebRequest.DefaultWebProxy;
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + server.Port);
            try
            {
                Assert.Throws<WebException>(() => PIVCheckAPICore.DownloadLicense("123"));
                Assert.Contains("systemid=" + systemId, server.LastRequest);
            }
            finally
            {
                WebRequest.DefaultWebProxy = proxy;
                server.Stop();
            }
        }

        [Fact]
        public void APivCardIsReadVerifiedAndSignsAndAWrongPinIsRefused()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            var manager = Manager<ISmartCardManager>("SmartCardManager");
            Assert.Contains(Reader, manager.Readers);
            try
            {
                using (var smartCard = manager.Connect(Reader))
                {
                    Assert.Equal(Applet.PIV, smartCard.Applet);
                    Assert.Equal(2, Assert.Throws<InvalidPINException>(() => smartCard.Unlock("999999")).RemainingTries);
                    smartCard.Unlock(TestCard.Pin);

                    var credential = smartCard.GetCredential();
                    Assert.Equal(TestCard.Fascn, credential.CardID);
                    Assert.Equal("JANE Q DOE", credential.Name);
                    Assert.Equal(DateTime.Today.AddYears(2), credential.Expiration);
                    Assert.Contains("CHUID.FASC-N", smartCard.Elements);
                    smartCard.Verify();

                    var data = new byte[256];
                    new Random(1).NextBytes(data);
                    data[0] = 0;
                    byte[] signature = smartCard.SignData(KeyIdentifier.CardAuthentication, data);
                    var cert = new X509CertificateParser().ReadCertificate(credential.Certificates.First(c => c.Name.StartsWith("X.509 Certificate for Card Authentication")).Data);
                    var rsa = new RsaEngine();
                    rsa.Init(false, cert.GetPublicKey());
                    Assert.Equal(data.Skip(1), rsa.ProcessBlock(signature, 0, signature.Length));
                }
            }
            finally
            {
                Dispose(manager);
            }
        }

        [Fact]
        public void WithoutThePinVerifyFallsBackToTheCardAuthenticationKeyAndRefusesAWrongOne()
        {
            var card = new TestCard();
            card.WritePiv();
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
            var pem = new StringWriter();
            new PemWriter(pem).WriteObject(generator.GenerateKeyPair().Private);
            card.Write("key_9E.pem", System.Text.Encoding.ASCII.GetBytes(pem.ToString()));
            card.Insert();
            var manager = Manager<ISmartCardManager>("SmartCardManager");
            try
            {
                using (var smartCard = manager.Connect(Reader))
                {
                    // the PIV Authentication key needs the PIN, so the card is checked with its Card Authentication key
                    Assert.Throws<NonAuthenticCardException>(() => smartCard.Verify());
                }
            }
            finally
            {
                Dispose(manager);
            }
        }

        [Fact]
        public void ChallengeVerifierAcceptsTheCardsSignedChallengeAndRefusesATamperedOne()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            var manager = Manager<ISmartCardManager>("SmartCardManager");
            try
            {
                using (var smartCard = manager.Connect(Reader))
                {
                    var cert = (byte[])smartCard.Read("X.509 Certificate for Card Authentication.Certificate").Value;
                    IChallengeVerifier verifier = Manager<IChallengeVerifier>("ChallengeVerifier", cert);
                    Assert.Equal(7, verifier.AlgorithmID);
                    byte[] challenge = verifier.ChallengeData;
                    byte[] response = smartCard.SignData(KeyIdentifier.CardAuthentication, challenge);
                    verifier.VerifyChallenge(challenge, response);
                    response[10] ^= 1;
                    Assert.Throws<ChallengeVerificationFailedException>(() => verifier.VerifyChallenge(challenge, response));
                }
            }
            finally
            {
                Dispose(manager);
            }

            // an ECC P-256 key takes a challenge of its 32-byte field size
            var generator = new ECKeyPairGenerator();
            generator.Init(new ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, new SecureRandom()));
            var key = generator.GenerateKeyPair();
            var certificate = new X509V3CertificateGenerator();
            certificate.SetSerialNumber(BigInteger.One);
            certificate.SetIssuerDN(new X509Name("CN=Card Auth"));
            certificate.SetSubjectDN(new X509Name("CN=Card Auth"));
            certificate.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            certificate.SetNotAfter(DateTime.UtcNow.AddYears(1));
            certificate.SetPublicKey(key.Public);
            byte[] ecc = certificate.Generate(new Asn1SignatureFactory("SHA256WITHECDSA", key.Private)).GetEncoded();
            Assert.Equal(32, Manager<IChallengeVerifier>("ChallengeVerifier", ecc).ChallengeData.Length);
        }

        [Fact]
        public void CclCheckRefusesAListedFascnFromAFileCcl()
        {
            const string listed = "70999999000001111234567890123451";
            string dir = Path.Combine(AppFramework.ApplicationDirectory, "ccl-tests");
            Directory.CreateDirectory(dir);
            string csv = string.Concat(new FascnParser().ConvertToBytes(listed).Select(b => b.ToString("X2"))) + ",20240101,CANCELLED\r\n";
            File.WriteAllText(Path.Combine(dir, "CCL.CSV"), csv);
            File.WriteAllText(Path.Combine(dir, "CCL.CSV.MD5"), string.Concat(System.Security.Cryptography.MD5.Create()
                .ComputeHash(System.Text.Encoding.ASCII.GetBytes(csv)).Select(b => b.ToString("x2"))) + "\n");

            var ccl = Manager<ICclManager>("CclManager");
            ccl.URI = new Uri(Path.Combine(dir, "CCL.CSV")).AbsoluteUri;
            ccl.MD5URI = new Uri(Path.Combine(dir, "CCL.CSV.MD5")).AbsoluteUri;
            ccl.Check("70998888000002221234567890123452");
            Assert.Throws<PIVCheckAPIException>(() => ccl.Check(listed));
        }

        /// <summary>A synthetic finger on the scanner stand-in: dark ridges at places drawn from the seed.</summary>
        private static void PlaceFinger(string file, int seed)
        {
            var random = new Random(seed);
            var pixels = Enumerable.Repeat((byte)230, 256 * 360).ToArray();
            for (int r = 0; r < 14; r++)
            {
                int x0 = random.Next(30, 226), y0 = random.Next(30, 330);
                double angle = random.NextDouble() * Math.PI;
                for (int t = -20; t <= 20; t++)
                    for (int dx = -2; dx <= 2; dx++)
                        for (int dy = -2; dy <= 2; dy++)
                            pixels[(int)(y0 + t * Math.Sin(angle) + dy) * 256 + (int)(x0 + t * Math.Cos(angle) + dx)] = 20;
            }
            File.WriteAllBytes(file, System.Text.Encoding.ASCII.GetBytes("P5\n256 360\n255\n").Concat(pixels).ToArray());
        }

        [Fact]
        public void AFingerCapturedThroughTheMorphoTrakPluginMatchesItsOwnTemplateBest()
        {
            string dir = Path.Combine(Path.GetTempPath(), "pivcheckapi-bio-" + Guid.NewGuid());
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", Path.Combine(dir, "finger.pgm"));
            try
            {
                var manager = Manager<IBiometricsManager>("BiometricsManager");
                PlaceFinger(Path.Combine(dir, "finger.pgm"), 1);
                manager.CaptureFingerprint(Path.Combine(dir, "first.fmr"), CaptureDevice.MorphoTrak, false, new[] { FingerType.RightIndex });
                PlaceFinger(Path.Combine(dir, "finger.pgm"), 2);
                manager.CaptureFingerprint(Path.Combine(dir, "second.fmr"), CaptureDevice.MorphoTrak, false, null);

                byte[] template = File.ReadAllBytes(Path.Combine(dir, "first.fmr"));
                Assert.Equal("FMR", System.Text.Encoding.ASCII.GetString(template, 0, 3));
                int same = manager.MatchFingerprint(Path.Combine(dir, "first.fmr"), template);
                Assert.True(same > manager.MatchFingerprint(Path.Combine(dir, "second.fmr"), template), "score " + same);
            }
            finally
            {
                AppFramework.Init(false).Configuration.SetCaptureDevice(null);
                Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", null);
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void RegistrationIsRefusedWithoutTheOptionAndBehindItsCheckReachesThePacsService()
        {
            var listener = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string dataDir = Path.Combine(Path.GetTempPath(), "pivcheckapi-pacs-" + Guid.NewGuid());
            var server = new PacsServer(port, dataDir, null);
            server.Start();
            try
            {
                var manager = Manager<IRegistrationManager>("RegistrationManager", "127.0.0.1", port);
                var credential = new CredentialData { CardID = "D4321A1F", Name = "Holder", Expiration = DateTime.Today.AddYears(1) };
                Assert.Equal("Not licensed for Registration", Assert.Throws<LicenseException>(() => manager.TestConnection()).Message);
                Assert.Throws<LicenseException>(() => manager.RegisterCredential(credential));

                // behind the check, the calls the manager makes to the server it was given
                var remote = AppFramework.Init().RemoteCommunications;
                remote.PerformHandshake();
                var converted = (ICardholderCredentials)manager.GetType().GetMethod("ConvertCredential", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { credential });
                remote.SubmitCredentials(converted);
                remote.ValidateCredentials(converted);
                Assert.Equal(Status.Active, remote.GetPACSCardStatus(PacsServer.DefaultPacs, "D4321A1F"));
                remote.SuspendCredential("D4321A1F");
                Assert.Equal(Status.Inactive, remote.GetPACSCardStatus(PacsServer.DefaultPacs, "D4321A1F"));
            }
            finally
            {
                server.Stop();
                Directory.Delete(dataDir, true);
            }
        }
    }

    [Collection("PKI")]
    public class PKIManagerTests : IDisposable
    {
        private readonly TestPki _pki = new TestPki("Test Root " + Guid.NewGuid());
        private readonly string _dataDir = Path.Combine(Path.GetTempPath(), "pivcheckapi-tests-" + Guid.NewGuid());

        public PKIManagerTests()
        {
            Directories.DataDir = _dataDir;
            Directory.CreateDirectory(Path.Combine(_dataDir, "crls"));
            _pki.Trust();
        }

        public void Dispose()
        {
            _pki.Dispose();
            Directory.Delete(_dataDir, true);
        }

        /// <summary>As PIVCheckAPICore.PKIManager: the plug-in is registered, then the manager made.</summary>
        private static IPKIManager Manager()
        {
            var application = AppFramework.Init(false);
            new Evsator.PivCheck.Blacklists.Plugins.PkiPlugin().Initialize(application.ConfigSerializer, application.LicenseController);
            return (IPKIManager)Activator.CreateInstance(typeof(PIVCheckAPICore).Assembly.GetType("Evsator.PIVCheckAPI.PKIManager"), true);
        }

        [Fact]
        public void CpvPassesAGoodCertificateAndRefusesOneTheCrlRevokes()
        {
            var good = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            var revoked = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            File.WriteAllBytes(Path.Combine(_dataDir, "crls", "root.crl"), _pki.Crl(revoked).GetEncoded());
            var manager = Manager();
            manager.ValidateCPV(good.GetEncoded(), CPVFlags.NoFlags, null, false);
            Assert.Contains("revoked", Assert.Throws<PKIException>(() => manager.ValidateCPV(revoked.GetEncoded(), CPVFlags.NoFlags, null, false)).Message);
        }

        [Fact]
        public void OcspPassesAGoodCertificateAndRefusesOneTheResponderRevokes()
        {
            var good = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            var revoked = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            File.WriteAllBytes(Path.Combine(_dataDir, "crls", "root.crl"), _pki.Crl().GetEncoded());
            using (var responder = new LocalHttpServer(request =>
            {
                var ocspRequest = new OcspReq(new BinaryReader(request.InputStream).ReadBytes((int)request.ContentLength64));
                var generator = new BasicOcspRespGenerator(_pki.RootKey.Public);
                foreach (var one in ocspRequest.GetRequestList())
                    generator.AddResponse(one.GetCertID(), one.GetCertID().SerialNumber.Equals(revoked.SerialNumber)
                        ? new RevokedStatus(DateTime.UtcNow.AddHours(-1), CrlReason.KeyCompromise) : CertificateStatus.Good,
                        DateTime.UtcNow, DateTime.UtcNow.AddDays(1), null);
                var basic = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", _pki.RootKey.Private), null, DateTime.UtcNow);
                return new OCSPRespGenerator().Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
            }))
            {
                var manager = Manager();
                manager.ValidateOCSP(good.GetEncoded(), new[] { responder.Url }, 5, CPVFlags.NoFlags, false);
                Assert.Contains("revoked", Assert.Throws<PKIException>(() => manager.ValidateOCSP(revoked.GetEncoded(), new[] { responder.Url }, 5, CPVFlags.NoFlags, false)).Message);
            }
        }

        [Fact]
        public void ScvpPassesAGoodCertificateAndRefusesOneTheServerRevokes()
        {
            var good = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            var revoked = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            using (var server = new ScvpServer(_pki.Root, _pki.Root, _pki.RootKey.Private))
            {
                server.Revoked.Add(revoked.SerialNumber);
                var manager = Manager();
                manager.ValidateSCVP(good.GetEncoded(), server.Url, 5, null);
                Assert.Contains("Revoked", Assert.Throws<PKIException>(() => manager.ValidateSCVP(revoked.GetEncoded(), server.Url, 5, null)).Message);
            }
        }
    }
}
