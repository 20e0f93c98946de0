using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using Com.Evsator.PivCheck.Crl;
using Com.Evsator.PivCheck.Crl.SQLite;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins;
using Ionic.Zip;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using Xunit;

namespace PkiPlugin.Tests
{
    /// <summary>
    /// The plug-in as 005 loads it: "PKI Plugin.dll" by file name through DynamicLoader, then
    /// Initialize with the host's settings and licence, then Verify of a card's certificates.
    /// </summary>
    [Collection("PKI")]
    public class PkiPluginTests : IDisposable
    {
        private readonly TestPki _pki = new TestPki("Test Root " + Guid.NewGuid());
        private readonly string _dataDir = Path.Combine(Path.GetTempPath(), "pki-tests-" + Guid.NewGuid());
        private readonly PKIConfigInfo _config = new PKIConfigInfo { PkiModel = PKIModels.CpvOnly };
        private readonly CardholderCredentials _credential = new CardholderCredentials { CardId = "47001234567890123456789012345678", ExpirationDate = DateTime.Now.AddYears(10) };
        private readonly AuditSession _session = new AuditSession();

        public PkiPluginTests()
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

        private IBlacklistPlugin LoadPlugin()
        {
            var serializer = new MemorySerializer();
            serializer.Set(Evsator.PivCheck.Blacklists.Plugins.PkiPlugin.PkiConfigKey, _config);
            var plugin = DynamicLoader.Load<IBlacklistPlugin>("PKI Plugin.dll");
            plugin.Initialize(serializer, new LicenseController());
            return plugin;
        }

        private void Verify(X509Certificate card)
        {
            _credential.Certificates.Add(new Certificate("X.509 Certificate for PIV Authentication", card.GetEncoded(), true));
            using (var plugin = LoadPlugin())
                plugin.Verify(_credential, false, _session);
        }

        private string VerifyFails(X509Certificate card)
        {
            return Assert.Throws<BlacklistVerificationException>(() => Verify(card)).Message;
        }

        private void PublishCrl(params X509Certificate[] revoked)
        {
            File.WriteAllBytes(Path.Combine(_dataDir, "crls", "root.crl"), _pki.Crl(revoked).GetEncoded());
        }

        [Fact]
        public void GoodCardCertificatePassesWithTheCrlsNextUpdate()
        {
            PublishCrl();
            Verify(_pki.CardCert(DateTime.UtcNow.AddYears(1)));
            Assert.Equal(PkiResults.Success, _session.PkiResult);
            Assert.Equal(DateTime.UtcNow.AddDays(7).Date, _credential.NextUpdate.ToUniversalTime());
        }

        [Fact]
        public void CertificateTheCrlListsIsRevoked()
        {
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            PublishCrl(card);
            Assert.Contains("revoked", VerifyFails(card));
            Assert.Equal(PkiResults.Revoked, _session.PkiResult);
        }

        [Fact]
        public void ExpiredCertificateFails()
        {
            PublishCrl();
            Assert.Contains("validity period", VerifyFails(_pki.CardCert(DateTime.UtcNow.AddDays(-1))));
            Assert.Equal(PkiResults.Unknown, _session.PkiResult);
        }

        [Fact]
        public void CertificateOfAnUntrustedIssuerFails()
        {
            using (var stranger = new TestPki("Stranger " + Guid.NewGuid()))
                Assert.Contains("trusted root", VerifyFails(stranger.CardCert(DateTime.UtcNow.AddYears(1))));
        }

        [Fact]
        public void CertificateWithoutTheConfiguredPolicyFails()
        {
            PublishCrl();
            _config.CertificatePolicyList.Add(new PolicyConfigInfo { ValidationPolicyOid = "2.16.840.1.101.3.2.1.3.7", PivAuthentication = true });
            Assert.Contains("policy", VerifyFails(_pki.CardCert(DateTime.UtcNow.AddYears(1))), StringComparison.OrdinalIgnoreCase);
            Assert.Equal(PkiResults.Unknown, _session.PkiResult);
        }

        [Fact]
        public void CertificateTheOcspResponderCallsRevokedIsRevoked()
        {
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            using (var responder = new LocalHttpServer(request =>
            {
                var ocspRequest = new OcspReq(new BinaryReader(request.InputStream).ReadBytes((int)request.ContentLength64));
                var generator = new BasicOcspRespGenerator(_pki.RootKey.Public);
                foreach (var one in ocspRequest.GetRequestList())
                    generator.AddResponse(one.GetCertID(), new RevokedStatus(DateTime.UtcNow.AddHours(-1), 1), DateTime.UtcNow, DateTime.UtcNow.AddDays(1), null);
                var basic = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", _pki.RootKey.Private), null, DateTime.UtcNow);
                return new OCSPRespGenerator().Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
            }))
            {
                _config.PkiModel = PKIModels.CpvPlusOcsp;
                _config.OcspList = new[] { new OcspConfigInfo(responder.Url, true, true, true, false, 5) };
                Assert.Equal("[X.509 Certificate for PIV Authentication] Certificate is revoked.", VerifyFails(card));
                Assert.Equal(PkiResults.Revoked, _session.PkiResult);
            }
        }

        [Fact]
        public void OcspResponseThatEnclosesTheResponderAndItsIssuerPasses()
        {
            PublishCrl();
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            var responderKey = TestPki.NewKey();
            var responderCert = _pki.CardCert(DateTime.UtcNow.AddYears(1), null, responderKey);
            using (var responder = new LocalHttpServer(request =>
            {
                var ocspRequest = new OcspReq(new BinaryReader(request.InputStream).ReadBytes((int)request.ContentLength64));
                var generator = new BasicOcspRespGenerator(responderKey.Public);
                foreach (var one in ocspRequest.GetRequestList())
                    generator.AddResponse(one.GetCertID(), CertificateStatus.Good, DateTime.UtcNow, DateTime.UtcNow.AddDays(1), null);
                var basic = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", responderKey.Private), new[] { responderCert, _pki.Root }, DateTime.UtcNow);
                return new OCSPRespGenerator().Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
            }))
            {
                _config.PkiModel = PKIModels.CpvPlusOcsp;
                _config.OcspList = new[] { new OcspConfigInfo(responder.Url, true, true, true, false, 5) };
                Verify(card);
                Assert.Equal(PkiResults.Success, _session.PkiResult);
            }
        }

        [Fact]
        public void UpdateFetchesPerPkiUpdaterXmlAndBuildsAQcrl()
        {
            var card = _pki.CardCert(DateTime.UtcNow.AddYears(1));
            var crl = _pki.Crl(card).GetEncoded();
            var bundle = new CmsSignedDataGenerator();
            bundle.AddCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(new ArrayList { _pki.Root })));
            var p7b = bundle.Generate(new CmsProcessableByteArray(new byte[0]), false).GetEncoded();
            var zip = new MemoryStream();
            using (var archive = new ZipFile())
            {
                archive.AddEntry("zipped.crl", crl);
                archive.Save(zip);
            }
            using (var server = new LocalHttpServer(request =>
                request.Url.AbsolutePath == "/root.crl" ? crl : request.Url.AbsolutePath == "/bundle.p7b" ? p7b : request.Url.AbsolutePath == "/crls.zip" ? zip.ToArray() : null))
            {
                using (var plugin = LoadPlugin())
                {
                    File.WriteAllText(Path.Combine(Directories.AppDir, "config", "pkiupdater.xml"),
                        "<cpvtool><urlgroup name='test' exts='.crl,.cer,.p7b,.zip'><url>" + server.Url + "root.crl</url><url>" + server.Url +
                        "bundle.p7b</url><url>" + server.Url + "crls.zip</url></urlgroup></cpvtool>");
                    plugin.Update(delegate { });
                }
            }
            Assert.True(File.Exists(Path.Combine(_dataDir, "certs", "bundle_xcert_00.cer")));
            Assert.True(File.Exists(Path.Combine(_dataDir, "crls", "zipped.crl")));
            Assert.True(File.Exists(Path.Combine(_dataDir, "crls", "root.qcrl")));
            var storage = new SQLiteCrlStorage(Path.Combine(_dataDir, "crls"));
            Assert.Equal(RevocationStatus.Revoked, storage.GetRevocationStatus(_pki.Root.SubjectDN, card.SerialNumber, false));
            Assert.Equal(RevocationStatus.OK, storage.GetRevocationStatus(_pki.Root.SubjectDN, _pki.Root.SerialNumber, false));
        }
    }

    /// <summary>The settings panel the host shows; its dialogs are answered as a user would fill them.</summary>
    public class PkiSettingsTests
    {
        private class AnsweredControl : PkiBlacklistControl
        {
            public string Answer;

            protected override DialogResult ShowDialog(Form dialog)
            {
                var ocsp = dialog as OcspAddOrModifyDialog;
                if (ocsp != null)
                    ocsp.RepeaterOrResponderUri = Answer;
                else
                    dialog.Controls.Find("_ScvpServerUrlTextBox", true)[0].Text = Answer;
                return DialogResult.OK;
            }
        }

        [Fact]
        public void SettingsAddEditAndRemoveOcspRespondersAndScvpServers()
        {
            var serializer = new MemorySerializer();
            using (var form = new Form())
            {
                var control = new AnsweredControl { Dock = DockStyle.Fill };
                form.Controls.Add(control);
                form.Show();
                control.ReadBlacklistConfig(serializer);
                var ocspList = (ListView)control.Controls.Find("_OcspListView", true)[0];
                Action<string> click = name => ((Button)control.Controls.Find(name, true)[0]).PerformClick();

                control.Answer = "http://127.0.0.1:1/ocsp";
                click("_OcspAddButton");
                ocspList.Items[0].Selected = true;
                control.Answer = "http://127.0.0.1:1/ocsp2";
                click("_OcspModifyButton");
                control.Answer = "http://127.0.0.1:1/scvp";
                click("_ScvpAddButton");
                control.WriteBlacklistConfig(serializer);

                var saved = serializer.Get<PKIConfigInfo>(Evsator.PivCheck.Blacklists.Plugins.PkiPlugin.PkiConfigKey);
                Assert.Equal(new[] { "http://127.0.0.1:1/ocsp2", PKIConfigInfo.LookupAiaText }, new[] { saved.OcspList[0].Address, saved.OcspList[1].Address });
                Assert.Equal("http://127.0.0.1:1/scvp", saved.ScvpList[0].ScvpServer);

                ocspList.Items[0].Selected = true;
                click("_OcspRemoveButton");
                ((ListView)control.Controls.Find("_ScvpListView", true)[0]).Items[0].Selected = true;
                click("_ScvpRemoveButton");
                control.WriteBlacklistConfig(serializer);
                saved = serializer.Get<PKIConfigInfo>(Evsator.PivCheck.Blacklists.Plugins.PkiPlugin.PkiConfigKey);
                Assert.Single(saved.OcspList);
                Assert.Empty(saved.ScvpList);
            }
        }
    }
}
