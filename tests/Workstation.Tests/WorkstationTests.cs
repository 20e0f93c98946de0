using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.Applications.Verification.Workstation;
using Evsator.PivCheck.Blacklists.Plugins;
using Evsator.PivCheck.Fingerprints;
using EvsatorCommonsSmartCards.Tests;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using PacsServiceStandIn;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Workstation.Tests
{
    /// <summary>
    /// The workstation as its Main joins it: the framework, LoginForm, then the main window that
    /// FrameworkController.Start reports to, with a card put in the stand-in reader and the PIN
    /// typed on the KeyPadForm. No licence key exists, so each session stops where the code stops it.
    /// </summary>
    public class WorkstationTests : IDisposable
    {
        private static readonly IApplicationFramework Framework = AppFramework.Init();
        private readonly TestCard card = new TestCard();
        private MainForm main;

        public WorkstationTests()
        {
            Reset();
        }

        public void Dispose()
        {
            if (main != null)
                main.Close();
            // the reader's polling thread would keep the test host running
            Framework.Configuration.SetSmartcardDevice(null);
            Reset();
        }

        /// <summary>No certificate or fingerprint checks, also in the stored settings.</summary>
        private static void Reset()
        {
            Framework.Configuration.EnableCertificateHandling = false;
            Framework.Configuration.VerifyFingerprintImage = false;
            Framework.Configuration.SetBlacklistPlugins(new List<IBlacklistPluginConfiguration>());
            Framework.Configuration.SetCaptureDevice(null);
            Framework.Configuration.Save();
        }

        /// <summary>Inserts the card and types the PIN on each keypad shown; returns the window's lines.</summary>
        private List<string> Session(string pin)
        {
            main = new MainForm(Framework);
            main.Show();
            card.Insert();
            // The keypad's modal loop runs inside DoEvents, so a timer answers it.
            var keypadAnswer = new Timer { Interval = 200 };
            keypadAnswer.Tick += (s, e) =>
            {
                foreach (var keypad in Application.OpenForms.OfType<KeyPadForm>().Where(f => f.Visible).ToList())
                {
                    // no PIN: the operator cancels the keypad
                    if (pin == null)
                    {
                        keypad.DialogResult = DialogResult.Cancel;
                        continue;
                    }
                    Field<TextBox>(keypad, "_pinBox").Text = pin;
                    Field<Button>(keypad, "_okButton").PerformClick();
                }
                // the finger is taken once the scanner has shown it (Capture, where the form offers it,
                // then OK a tick later, once the preview has stopped); a failed certificate check is stopped
                foreach (var capture in Application.OpenForms.OfType<FingerprintCaptureForm>().Where(f => f.Visible).ToList())
                {
                    if (capture.CaptureButton.Visible && capture.CaptureButton.Enabled && capture.Picture.Image != null)
                        capture.CaptureButton.PerformClick();
                    else if (capture.OkButton.Enabled)
                        capture.OkButton.PerformClick();
                }
                foreach (var question in Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.GetType().Name == "MessageBoxForm").ToList())
                    question.DialogResult = DialogResult.Abort;
            };
            keypadAnswer.Start();
            var end = DateTime.Now.AddSeconds(60);
            while (DateTime.Now < end && !Lines().Any(l => l.StartsWith("UserAuthenticated") || l.StartsWith("UserNotAuthenticated")))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            keypadAnswer.Dispose();
            return Lines();
        }

        private List<string> Lines()
        {
            return main.Steps.Items.Cast<string>().ToList();
        }

        private static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        [Fact]
        public void AfterLoginAGoodPivCardAndItsPinAreAuthenticatedAndTheSessionStopsAtTheLicence()
        {
            using (var login = new LoginForm(Framework))
            {
                login.Show();
                Field<TextBox>(login, "textBoxUserId").Text = "admin";
                Field<TextBox>(login, "textBoxPassword").Text = "password";
                login.GetType().GetMethod("btnOk_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(login, new object[] { login, EventArgs.Empty });
                Assert.Equal(DialogResult.OK, login.DialogResult);
            }
            card.WritePiv();

            var lines = Session(TestCard.Pin);

            Assert.Equal("Insert a card in Stand-in Reader 0", lines[0]);
            Assert.Equal(new[] { "CardInserted", "AwaitingPINInput", "PINEntered", "AwaitingCardInfoRetrieval" }, lines.Skip(1).Take(4));
            Assert.Contains("CardRetrievalStep: Verifying card authenticity...", lines);
            Assert.Equal(new[] { "CardInfoRetrieved", "UserAuthenticated: JANE Q DOE " + TestCard.Fascn }, lines.Skip(lines.Count - 2));
        }

        [Fact]
        public void AWrongPinIsDeniedAfterTheTriesTheCardAllows()
        {
            card.WritePiv();

            var lines = Session("999999");

            Assert.Contains("InvalidPIN: 2 tries left", lines);
            Assert.Contains("InvalidPIN: 1 tries left", lines);
            Assert.Equal(new[] { "MaxPINAttemptsReached", "CardInfoRetrievalFailed", "UserNotAuthenticated" }, lines.Skip(lines.Count - 3));
        }

        [Fact]
        public void AnExpiredCardIsDenied()
        {
            Rewrite(card, TestCard.Fascn, DateTime.Today.AddDays(-1));

            var lines = Session(TestCard.Pin);

            // the card library refuses the expired CHUID before the session's own expiry check
            Assert.Equal(new[] { "NonAuthenticCard: CHUID is expired", "CardInfoRetrievalFailed", "UserNotAuthenticated" }, lines.Skip(lines.Count - 3));
        }

        /// <summary>The PKI plug-in checks the card's certificates against a CRL that lists its PIV Authentication certificate.</summary>
        [Fact]
        public void ACardWithARevokedCertificateIsDenied()
        {
            var pivAuth = Rewrite(card, TestCard.Fascn, DateTime.Today.AddYears(2));
            var signer = (AsymmetricCipherKeyPair)typeof(TestCard).GetField("signer", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            var root = new System.Security.Cryptography.X509Certificates.X509Certificate2(((X509Certificate)typeof(TestCard).GetField("signerCert", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null)).GetEncoded());
            var crl = new X509V2CrlGenerator();
            crl.SetIssuerDN(pivAuth.IssuerDN);
            crl.SetThisUpdate(DateTime.UtcNow.AddHours(-1));
            crl.SetNextUpdate(DateTime.UtcNow.AddDays(7));
            crl.AddCrlEntry(pivAuth.SerialNumber, DateTime.UtcNow.AddHours(-1), CrlReason.KeyCompromise);
            // the plug-in keeps its CRLs under the data directory the configuration names
            string dataDir = Framework.Configuration.DataDirectory, pkiDir = Path.Combine(Path.GetTempPath(), "workstation-pki-" + Guid.NewGuid());
            Framework.Configuration.DataDirectory = pkiDir;
            Framework.Configuration.Save();
            Directory.CreateDirectory(Path.Combine(pkiDir, "crls"));
            File.WriteAllBytes(Path.Combine(pkiDir, "crls", "signer.crl"), crl.Generate(new Asn1SignatureFactory("SHA256WITHRSA", signer.Private)).GetEncoded());
            var store = new System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.Root, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser);
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite);
            store.Add(root);
            try
            {
                Framework.Configuration.Set(PkiPlugin.PkiConfigKey, new PKIConfigInfo { PkiModel = PKIModels.CpvOnly });
                Framework.Configuration.SetBlacklistPlugins(Framework.Configuration.BlacklistPlugins.Where(p => p.Name == "PKI Plugin").ToList());
                Framework.Configuration.EnableCertificateHandling = true;

                var lines = Session(TestCard.Pin);

                Assert.Contains(lines, l => l.StartsWith("CertificatesNotValidated: [X.509 Certificate for PIV Authentication]") && l.EndsWith("The certificate is revoked (CN=PIV Auth)."));
                Assert.Equal("UserNotAuthenticated", lines.Last());
            }
            finally
            {
                store.Remove(root);
                store.Close();
                Framework.Configuration.DataDirectory = dataDir;
                Framework.Configuration.Save();
                Directory.Delete(pkiDir, true);
            }
        }

        /// <summary>A TWIC card (FASC-N 7099...) whose FASC-N the TWIC CCL plug-in finds on the cancelled card list.</summary>
        [Fact]
        public void ATwicCardOnTheCclIsDenied()
        {
            const string twic = "70999999000001111234567890123451";
            Rewrite(card, twic, DateTime.Today.AddYears(2));
            string ccl = Path.Combine(card.Dir, "CCL.CSV");
            File.WriteAllText(ccl, string.Concat(new FascnParser().ConvertToBytes(twic).Select(b => b.ToString("X2"))) + ",20240101,CANCELLED\r\n");
            TWICCCLPlugin.CacheCcl(new Uri(ccl).AbsoluteUri, null);
            Framework.Configuration.Set(TWICCCLPlugin.CONFIG_KEY, new TWICCCLPlugin.TwicCclConfigData { url = new Uri(ccl).AbsoluteUri, warnHours = 24, autoDownload = true });
            Framework.Configuration.SetBlacklistPlugins(Framework.Configuration.BlacklistPlugins.Where(p => p.Name == "TWIC CCL Plugin").ToList());
            Framework.Configuration.EnableCertificateHandling = true;

            var lines = Session(TestCard.Pin);

            Assert.Contains("CertificatesNotValidated: FASC-N is on the CCL.", lines);
            Assert.Equal("UserNotAuthenticated", lines.Last());
        }

        /// <summary>Settings > Server configuration... on the main window: the operator ticks the TWIC CCL panel's Enabled box, and the session's configuration has the plug-in and the certificate checks on.</summary>
        [Fact]
        public void TheServerConfigurationOfTheSettingsMenuTurnsABlacklistPluginOn()
        {
            main = new MainForm(Framework);
            main.Show();
            var answer = new Timer { Interval = 200 };
            answer.Tick += (s, e) =>
            {
                foreach (var form in Application.OpenForms.OfType<ServerConfiguration>().Where(f => f.Visible).ToList())
                {
                    form.TwicCclBlacklistControl.Controls.OfType<CheckBox>().First(c => c.Text == "Enabled").Checked = true;
                    Field<Button>(form, "buttonOk").PerformClick();
                }
            };
            answer.Start();
            ((ToolStripMenuItem)main.MainMenuStrip.Items[0]).DropDownItems[0].PerformClick();
            answer.Dispose();

            Assert.True(Framework.Configuration.EnableCertificateHandling);
            Assert.Equal(new[] { "TWIC CCL Plugin" }, Framework.Configuration.ConfiguredBlacklistPlugins.Select(p => p.Name));
        }

        /// <summary>The blacklist updater beside the workstation runs the configured TWIC CCL plug-in's Update: the CCL is downloaded into the cache.</summary>
        [Fact]
        public void TheBlacklistUpdaterDownloadsTheConfiguredPluginsLists()
        {
            string ccl = Path.Combine(card.Dir, "CCL.CSV"), cache = Path.Combine(Directories.DataDir, "cache");
            File.WriteAllText(ccl, string.Concat(new FascnParser().ConvertToBytes("70999999000001111234567890123451").Select(b => b.ToString("X2"))) + ",20240101,CANCELLED\r\n");
            if (Directory.Exists(cache))
                Directory.Delete(cache, true);
            Framework.Configuration.Set(TWICCCLPlugin.CONFIG_KEY, new TWICCCLPlugin.TwicCclConfigData { url = new Uri(ccl).AbsoluteUri, autoDownload = true });
            Framework.Configuration.SetBlacklistPlugins(Framework.Configuration.BlacklistPlugins.Where(p => p.Name == "TWIC CCL Plugin").ToList());
            Framework.Configuration.RunBlacklistUpdater = true;
            Framework.Configuration.Save();

            var updater = Process.Start(new ProcessStartInfo("mono", "BlacklistUpdater.exe") { WorkingDirectory = AppFramework.ApplicationDirectory, UseShellExecute = false, RedirectStandardOutput = true });
            var lines = new List<string>();
            try
            {
                for (string line; (line = updater.StandardOutput.ReadLine()) != null && !line.StartsWith("Next update");)
                    lines.Add(line);
            }
            finally
            {
                updater.Kill();
                updater.WaitForExit();
            }

            Assert.Equal("Updating TWIC CCL Plugin", lines.First());
            Assert.True(File.Exists(Path.Combine(cache, "ccl.db")));
        }

        /// <summary>The card holds the scanner's template of one finger; the scanner stand-in is shown that finger, then another.</summary>
        [Theory]
        [InlineData("MorphoTrak", 1, "FingerPrintMatched: The fingerprint template was matched", "UserAuthenticated: JANE Q DOE " + TestCard.Fascn)]
        [InlineData("MorphoTrak", 2, "FingerPrintDidNotMatch: The fingerprint did not match the card.", "UserNotAuthenticated")]
        [InlineData("Lumidigm", 1, "FingerPrintMatched: The fingerprint template was matched", "UserAuthenticated: JANE Q DOE " + TestCard.Fascn)]
        public void TheCardsFingerprintIsMatchedAgainstTheScannersCapture(string device, int fingerOnScanner, string match, string result)
        {
            string finger = Path.Combine(card.Dir, "finger.pgm");
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", finger);
            PlaceFinger(finger, 1);
            Rewrite(card, TestCard.Fascn, DateTime.Today.AddYears(2), DynamicLoader.Load<IFingerprintScannerDevice>(device + " Capture Plugin.dll").Acquire(new[] { FingerTypes.RightIndexFinger }, false));
            PlaceFinger(finger, fingerOnScanner);
            Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == device + " Capture Device"));
            Framework.Configuration.VerifyFingerprintImage = true;
            // the stored threshold is on the default matcher's scale; the device's matcher's own is set
            float threshold = Framework.Configuration.FingerprintMatchThreshold;
            Framework.Configuration.FingerprintMatchThreshold = Framework.VerificationController.DefaultThreshold;
            try
            {
                var lines = Session(TestCard.Pin);

                Assert.Contains("FingerprintCaptured", lines);
                Assert.Contains(match, lines);
                Assert.Equal(result, lines.Last());
            }
            finally
            {
                Framework.Configuration.FingerprintMatchThreshold = threshold;
            }
        }

        /// <summary>Fingerprint verification on and the PIN entry cancelled: the card is read without its PIN, so without its fingerprints, and the holder is denied, not let in with neither check.</summary>
        [Fact]
        public void ACancelledPinWithFingerprintVerificationOnIsDenied()
        {
            card.WritePiv();
            // the security object is read without the PIN, as on a PIV card
            File.Move(Path.Combine(card.Staged, "pindo_5FC106"), Path.Combine(card.Staged, "do_5FC106"));
            Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == "MorphoTrak Capture Device"));
            Framework.Configuration.VerifyFingerprintImage = true;

            var lines = Session(null);

            Assert.Equal(new[] { "InsufficientCardData", "UserNotAuthenticated" }, lines.Skip(lines.Count - 2));
        }

        /// <summary>The Identix scanner and its matcher, the default one: the BioEngine refuses the licence that the licence form set.</summary>
        [Fact]
        public void TheIdentixMatchStopsAtTheEnginesLicenceRefusal()
        {
            string finger = Path.Combine(card.Dir, "finger.pgm");
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", finger);
            PlaceFinger(finger, 1);
            // the card holds the finger's minutiae record, as the MorphoTrak scanner makes it
            Rewrite(card, TestCard.Fascn, DateTime.Today.AddYears(2), DynamicLoader.Load<IFingerprintScannerDevice>("MorphoTrak Capture Plugin.dll").Acquire(new[] { FingerTypes.RightIndexFinger }, false));
            Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == "Identix Capture Device"));
            Framework.Configuration.VerifyFingerprintImage = true;
            Framework.VerificationController.CustomerID = "Customer";
            Framework.VerificationController.LicenseString = "Licence";

            var lines = Session(TestCard.Pin);

            Assert.Contains("FingerprintCaptured", lines);
            Assert.Equal(new[] { "FingerPrintDidNotMatch: The Identix BioEngine license is not valid.", "UserNotAuthenticated" }, lines.Skip(lines.Count - 2));
        }

        /// <summary>Settings > License... with the Identix scanner selected: the Identix box shows the computer ID of the engine's common library, not the product's system ID.</summary>
        [Fact]
        public void TheLicenceFormsIdentixBoxShowsTheEnginesComputerId()
        {
            Framework.Configuration.SetCaptureDevice(Framework.Configuration.CaptureDevices.Single(d => d.Name == "Identix Capture Device"));
            main = new MainForm(Framework);
            main.Show();
            string shown = null;
            bool boxShown = false;
            var answer = new Timer { Interval = 200 };
            answer.Tick += (s, e) =>
            {
                foreach (var form in Application.OpenForms.OfType<LicenseForm>().Where(f => f.Visible).ToList())
                {
                    boxShown = Field<GroupBox>(form, "identixLicenseGroupBox").Visible;
                    shown = Field<TextBox>(form, "identixComputerIdTextBox").Text;
                    Field<Button>(form, "cancelButton").PerformClick();
                }
            };
            answer.Start();
            ((ToolStripMenuItem)main.MainMenuStrip.Items[0]).DropDownItems[2].PerformClick();
            answer.Dispose();

            Assert.True(boxShown);
            Assert.Equal(Evsator.Application.Framework.IdxCommon.IdxCommon.GetComputerID(), shown);
            Assert.NotEqual(Framework.LicenseController.SystemID, shown);
        }

        /// <summary>A synthetic finger as the scanner stand-in reads it: dark ridges at places drawn from the seed.</summary>
        private static void PlaceFinger(string file, int seed)
        {
            const int W = 256, H = 360;
            var random = new Random(seed);
            var pixels = Enumerable.Repeat((byte)230, W * H).ToArray();
            for (int r = 0; r < 14; r++)
            {
                int x0 = random.Next(30, W - 30), y0 = random.Next(30, H - 30);
                double angle = random.NextDouble() * Math.PI;
                for (int t = -20; t <= 20; t++)
                    for (int dx = -2; dx <= 2; dx++)
                        for (int dy = -2; dy <= 2; dy++)
                            pixels[(int)(y0 + t * Math.Sin(angle) + dy) * W + (int)(x0 + t * Math.Cos(angle) + dx)] = 20;
            }
            File.WriteAllBytes(file, Encoding.ASCII.GetBytes("P5\n" + W + " " + H + "\n255\n").Concat(pixels).ToArray());
        }

        [Fact]
        public void TheSessionIsAuditedLocally()
        {
            Framework.AuditController.Cleanup();
            card.WritePiv();

            Session(TestCard.Pin);
            // the session thread holds the audit container open while it saves
            IList<IAuditSession> saved = null;
            var end = DateTime.Now.AddSeconds(10);
            while (DateTime.Now < end && (saved == null || saved.Count == 0))
            {
                try { saved = Framework.AuditController.SavedAuditSessions.ToList(); }
                catch (IOException) { }
                System.Threading.Thread.Sleep(50);
            }

            var audit = saved.Single();
            Assert.Equal(TestCard.Fascn, audit.Fascn);
            Assert.Equal(1, audit.PinAttempts);
            Assert.Equal(AuthenticatedResults.Authenticated, audit.AuthenticatedResult);
            Assert.Equal(DateTime.Today.AddYears(2), audit.CardExpiration);
        }

        /// <summary>Behind the Plus licence: the registration the session submits, and the offline .dat it keeps when the server is down.</summary>
        [Fact]
        public void TheCardIsRegisteredWithThePacsServiceOrSavedOfflineWhenItIsDown()
        {
            card.WritePiv();
            card.Insert();
            ICardholderCredentials credentials;
            using (var reader = new Evsator.Commons.SmartCards.SmartcardReader { Name = "Stand-in Reader 0" })
                credentials = reader.Acquire(TestCard.Pin, true, false, new Session(), new Progress());
            string dataDir = Path.Combine(Path.GetTempPath(), "workstation-pacs-" + Guid.NewGuid());
            int port = FreePort();
            var server = new PacsServer(port, dataDir, null);
            server.Start();
            Framework.Configuration.ServerUrl = "127.0.0.1";
            Framework.Configuration.ServerPort = port;
            try
            {
                Framework.RemoteCommunications.SubmitCredentials(credentials);
                Framework.RemoteCommunications.ValidateCredentials(credentials);
                Assert.Equal(Status.Active, Framework.RemoteCommunications.GetPACSCardStatus(PacsServer.DefaultPacs, TestCard.Fascn));
                Framework.KeyManager.PubKey = Framework.RemoteCommunications.GetServerKey(Framework.LicenseController.SystemID);
            }
            finally
            {
                server.Stop();
                Directory.Delete(dataDir, true);
            }

            if (Directory.Exists(Framework.Configuration.OfflineFolder))
                Directory.Delete(Framework.Configuration.OfflineFolder, true);
            Assert.ThrowsAny<Exception>(() => Framework.RemoteCommunications.SubmitCredentials(credentials));
            var controller = new FrameworkController(Framework);
            controller.GetType().GetMethod("RegisterLocally", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(controller, new object[] { credentials });

            string offline = Directory.GetFiles(Framework.Configuration.OfflineFolder).Single();
            Assert.Matches(@"127\.0\.0\.1_\d{8}-\d{6}\.dat$", offline);
        }

        /// <summary>Behind the door-control licence: the Wiegand packet for the card's FASC-N, received by a listener playing the converter.</summary>
        [Fact]
        public void TheDoorPacketCarriesTheFascnBitsAndItsChecksum()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var received = Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var buffer = new byte[256];
                    int n = stream.Read(buffer, 0, buffer.Length);
                    stream.Write(buffer, 0, n);
                    return buffer.Take(n).ToArray();
                }
            });
            var converter = new Evsator.Application.Framework.DoorControl.SimpleWiegandConverter { Address = "127.0.0.1", PortNumber = ((IPEndPoint)listener.LocalEndpoint).Port };
            byte[] bits = DoorController.Fascn48BitGsa(TestCard.Fascn);
            // the 48 bits fill the 31-byte SIO buffer, zero bytes first
            Assert.Equal(31, bits.Length);
            try
            {
                DoorController.SendWiegandData(converter, 48, bits);
            }
            finally
            {
                listener.Stop();
            }

            byte[] packet = received.Result;
            Assert.Equal(new byte[] { 0, 0, 0, (byte)(packet.Length - 3), 0xF1, 0x01, 0xF1, 0x06, 0x00, 0x19, 48 }, packet.Take(11));
            Assert.Equal(bits, packet.Skip(11).Take(packet.Length - 12));
            Assert.Equal((byte)(packet.Take(packet.Length - 1).Sum(b => b) % 256), packet.Last());
        }

        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>
        /// Writes the CHUID, the two certificates, the biometric CBEFFs and the security object again,
        /// as TestCard.WritePiv does, with another FASC-N, expiry date or minutiae record; returns the
        /// PIV Authentication certificate.
        /// </summary>
        private static X509Certificate Rewrite(TestCard card, string fascnText, DateTime expiry, byte[] fmr = null)
        {
            card.WritePiv();
            Func<string, object[], object> call = (name, args) => typeof(TestCard).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, args);
            Func<int, byte[], byte[]> tlv = (tag, value) => (byte[])call("Tlv", new object[] { tag, value });
            Func<byte[][], byte[]> concat = parts => parts.SelectMany(p => p).ToArray();
            Func<string, object> key = name => typeof(TestCard).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            byte[] fascn = new FascnParser().ConvertToBytes(fascnText);
            byte[] end = { 0xFE, 0x00 };
            var unsigned = concat(new[] { tlv(0x30, fascn), tlv(0x34, TestCard.Guid), tlv(0x35, Encoding.ASCII.GetBytes(expiry.ToString("yyyyMMdd"))) });
            var chuid = concat(new[] { unsigned, tlv(0x3E, (byte[])call("Sign", new object[] { concat(new[] { unsigned, end }), false, null })), end });
            var fingerprints = concat(new[] { tlv(0xBC, (byte[])call("Cbeff", new object[] { fascn, 0x0201, 0x08, fmr ?? Encoding.ASCII.GetBytes("FMR\0 020\0 minutiae") })), end });
            var jpeg = new MemoryStream();
            new System.Drawing.Bitmap(8, 6).Save(jpeg, System.Drawing.Imaging.ImageFormat.Jpeg);
            var facialImage = concat(new[] { tlv(0xBC, (byte[])call("Cbeff", new object[] { fascn, 0x0501, 0x02, call("FacialImage", new object[] { jpeg.ToArray() }) })), end });
            var pivAuth = (X509Certificate)call("Cert", new[] { "PIV Auth", key("pivAuth"), fascn, TestCard.Guid });
            var cardAuth = (X509Certificate)call("Cert", new[] { "Card Auth", key("cardAuth"), fascn, TestCard.Guid });
            Func<int, byte[], DerSequence> hash = (number, container) => new DerSequence(new DerInteger(number), new DerOctetString(DigestUtilities.CalculateDigest("SHA-256", container)));
            var lds = new DerSequence(new DerInteger(0), new AlgorithmIdentifier(NistObjectIdentifiers.IdSha256), new DerSequence(hash(1, chuid), hash(2, fingerprints))).GetEncoded();
            card.Write("do_5FC102", tlv(0x53, chuid));
            card.Write("do_5FC105", tlv(0x53, concat(new[] { tlv(0x70, pivAuth.GetEncoded()), tlv(0x71, new byte[1]), end })));
            card.Write("do_5FC101", tlv(0x53, concat(new[] { tlv(0x70, cardAuth.GetEncoded()), tlv(0x71, new byte[1]), end })));
            card.Write("pindo_5FC103", tlv(0x53, fingerprints));
            card.Write("pindo_5FC108", tlv(0x53, facialImage));
            card.Write("pindo_5FC106", tlv(0x53, concat(new[] { tlv(0xBA, new byte[] { 0x01, 0x30, 0x00, 0x02, 0x60, 0x10 }),
                tlv(0xBB, (byte[])call("Sign", new object[] { lds, true, null })), end })));
            return pivAuth;
        }
    }
}
