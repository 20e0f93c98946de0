using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.PivCheck.Blacklists.Plugins;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.X509;
using ScvpServerStandIn;
using Xunit;

namespace PkiPlugin.Tests
{
    /// <summary>
    /// SCVP as the only PKI model: the plug-in asks the SCVP stand-in (stubs/ScvpServer) about each
    /// card certificate and takes its answer.
    /// </summary>
    [Collection("PKI")]
    public class ScvpTests : IDisposable
    {
        private readonly TestPki _pki = new TestPki("SCVP Root " + Guid.NewGuid());
        private readonly ScvpServer _server;
        private readonly string _dataDir = Path.Combine(Path.GetTempPath(), "scvp-tests-" + Guid.NewGuid());
        private readonly AuditSession _session = new AuditSession();

        public ScvpTests()
        {
            // The stand-in signs its answers with the trusted root, as the request's protectResponse asks.
            _server = new ScvpServer(_pki.Root, _pki.Root, _pki.RootKey.Private);
            _pki.Trust();
            Directories.DataDir = _dataDir;
            Directory.CreateDirectory(_dataDir);
        }

        public void Dispose()
        {
            _server.Dispose();
            _pki.Dispose();
            Directory.Delete(_dataDir, true);
        }

        private void Verify(X509Certificate card, ScvpConfig scvp)
        {
            var serializer = new MemorySerializer();
            var config = new PKIConfigInfo { PkiModel = PKIModels.ScvpOnly };
            config.ScvpList.Add(scvp);
            serializer.Set(Evsator.PivCheck.Blacklists.Plugins.PkiPlugin.PkiConfigKey, config);
            var credential = new CardholderCredentials { CardId = "47001234567890123456789012345678", ExpirationDate = DateTime.Now.AddYears(10) };
            credential.Certificates.Add(new Certificate("X.509 Certificate for PIV Authentication", card.GetEncoded(), true));
            using (var plugin = DynamicLoader.Load<IBlacklistPlugin>("PKI Plugin.dll"))
            {
                plugin.Initialize(serializer, new LicenseController());
                plugin.Verify(credential, false, _session);
            }
        }

        /// <summary>Fills the Generate Key dialog as a user would, and accepts its save dialog.</summary>
        private static string GenerateKey(string commonName, string password)
        {
            using (var form = new GenerateKeyForm())
            using (var timer = new Timer { Interval = 200 })
            {
                form.Show();
                Action<string, string> type = (name, text) => form.Controls.Find(name, true)[0].Text = text;
                type("friendlyNameTextBox", "SCVP signer");
                type("commonNameTextBox", commonName);
                type("passwordTextBox", password);
                type("confirmPasswordTextBox", password);
                timer.Tick += delegate
                {
                    foreach (Form open in Application.OpenForms.Cast<Form>().Where(f => f != form).ToList())
                    {
                        var save = Descendants(open).OfType<Button>().FirstOrDefault(b => b.Text.Replace("&", "") == "Save");
                        if (save != null)
                        {
                            timer.Stop();
                            save.PerformClick();
                        }
                    }
                };
                timer.Start();
                ((Button)form.Controls.Find("okButton", true)[0]).PerformClick();
                return form.KeyFile;
            }
        }

        private static System.Collections.Generic.IEnumerable<Control> Descendants(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (var grandChild in Descendants(child))
                    yield return grandChild;
            }
        }

        [Fact]
        public void RequestSignedWithAGeneratedKeyIsCheckedAndAGoodCertificatePasses()
        {
            string name = "scvp-" + Guid.NewGuid().ToString("N");
            string keyFile = GenerateKey(name, "secret");
            X509Certificate signer = null;
            try
            {
                Assert.EndsWith(name + ".pfx", keyFile);
                var requester = new X509CertificateParser().ReadCertificate(File.ReadAllBytes(Path.ChangeExtension(keyFile, "cer")));
                // The signature is checked against the requester's certificate, then the CVRequest goes on to the stand-in.
                using (var front = new LocalHttpServer(request =>
                {
                    var signed = new CmsSignedData(new BinaryReader(request.InputStream).ReadBytes((int)request.ContentLength64));
                    var info = signed.GetSignerInfos().GetSigners().Cast<SignerInformation>().Single();
                    if (!info.Verify(requester))
                        return null;
                    signer = signed.GetCertificates("Collection").GetMatches(info.SignerID).Cast<X509Certificate>().Single();
                    var content = new ContentInfo(new DerObjectIdentifier(signed.SignedContentType.Id), Asn1Object.FromByteArray((byte[])signed.SignedContent.GetContent()));
                    return new WebClient().UploadData(_server.Url, content.GetDerEncoded());
                }))
                {
                    Verify(_pki.CardCert(DateTime.UtcNow.AddYears(1)), new ScvpConfig { ScvpServer = front.Url, Sign = true, SigningCert = keyFile, SigningCertPassword = "secret", UseNonce = true });
                }
                Assert.Equal(PkiResults.Success, _session.PkiResult);
                Assert.Equal(requester, signer);
            }
            finally
            {
                File.Delete(keyFile);
                File.Delete(Path.ChangeExtension(keyFile, "cer"));
            }
        }

        [Fact]
        public void CertificateTheScvpServerCallsRevokedIsRevoked()
        {
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            _server.Revoked.Add(card.SerialNumber);

            var error = Assert.Throws<BlacklistVerificationException>(() => Verify(card, new ScvpConfig { ScvpServer = _server.Url }));

            Assert.Equal("[X.509 Certificate for PIV Authentication] SCVP response indicates non-valid certificate: certPathNotValid, NotValid, Revoked", error.Message);
            Assert.Equal(PkiResults.Revoked, _session.PkiResult);
        }

        [Fact]
        public void UnsignedResponseIsRefusedByDefault()
        {
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));

            using (var unsigned = new ScvpServer(_pki.Root))
            {
                var error = Assert.ThrowsAny<Exception>(() => Verify(card, new ScvpConfig { ScvpServer = unsigned.Url }));

                Assert.Contains("not signed", error.Message);
            }
            Assert.NotEqual(PkiResults.Success, _session.PkiResult);
        }

        [Fact]
        public void CheckWithoutTheServerCertificateCheckLeavesTheProcessWideValidationAlone()
        {
            var before = ServicePointManager.ServerCertificateValidationCallback;

            Verify(_pki.CardCert(DateTime.UtcNow.AddYears(1)), new ScvpConfig { ScvpServer = _server.Url, ValidateSslCertificate = false });

            Assert.Equal(PkiResults.Success, _session.PkiResult);
            Assert.Same(before, ServicePointManager.ServerCertificateValidationCallback);
        }

        [Fact]
        public void CertReplyReadsItsOwnEncodingAgain()
        {
            var reply = new DerSequence(new DerTaggedObject(false, 0, _pki.CardCert(DateTime.UtcNow.AddYears(1)).CertificateStructure),
                new DerEnumerated(0), new DerGeneralizedTime(DateTime.UtcNow), new DerSequence(), new DerSequence());
            var type = typeof(ScvpConfig).Assembly.GetType("Evsator.PivCheck.Blacklists.Plugins.scvp.CertReply");

            var encoded = ((Asn1Encodable)Activator.CreateInstance(type, reply)).ToAsn1Object();

            Assert.Equal(reply.GetDerEncoded(), encoded.GetDerEncoded());
            Activator.CreateInstance(type, Asn1Object.FromByteArray(encoded.GetDerEncoded()));
        }

        [Fact]
        public void ResponseThatEchoesAPolicyWithOneTrustAnchorAKeyUsageAndKeyPurposesIsRead()
        {
            var policy = new DerSequence(new DerSequence(new DerObjectIdentifier("1.3.6.1.5.5.7.19.1")),
                new DerTaggedObject(false, 5, new DerSequence(new DerTaggedObject(false, 0, _pki.Root.CertificateStructure))),
                new DerTaggedObject(false, 6, new DerSequence(new KeyUsage(KeyUsage.DigitalSignature))),
                new DerTaggedObject(false, 7, new DerSequence(KeyPurposeID.IdKPClientAuth)),
                new DerTaggedObject(false, 8, new DerSequence(KeyPurposeID.IdKPSmartCardLogon)));
            // The unsigned stand-in's answer gets the policy as respValidationPolicy ([0], after responseStatus).
            using (var unsigned = new ScvpServer(_pki.Root))
            using (var front = new LocalHttpServer(request =>
            {
                var answer = ContentInfo.GetInstance(Asn1Object.FromByteArray(new WebClient().UploadData(unsigned.Url,
                    new BinaryReader(request.InputStream).ReadBytes((int)request.ContentLength64))));
                var fields = Asn1Sequence.GetInstance(answer.Content).Cast<Asn1Encodable>().ToList();
                fields.Insert(4, new DerTaggedObject(false, 0, policy));
                return new ContentInfo(answer.ContentType, new DerSequence(fields.ToArray())).GetDerEncoded();
            }))
            {
                Verify(_pki.CardCert(DateTime.UtcNow.AddYears(1)), new ScvpConfig { ScvpServer = front.Url, ValidateScvpSignature = false });
            }
            Assert.Equal(PkiResults.Success, _session.PkiResult);
        }
    }
}
