using System;
using System.Collections.Generic;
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
using EvsatorCommonsSmartCards.Tests;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Security;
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

        public void Dispose()
        {
            if (main != null)
                main.Close();
            // the reader's polling thread would keep the test host running
            Framework.Configuration.SetSmartcardDevice(null);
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
                    Field<TextBox>(keypad, "_pinBox").Text = pin;
                    Field<Button>(keypad, "_okButton").PerformClick();
                }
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
            card.WritePiv();
            Expire(card);

            var lines = Session(TestCard.Pin);

            // the card library refuses the expired CHUID before the session's own expiry check
            Assert.Equal(new[] { "NonAuthenticCard: CHUID is expired", "CardInfoRetrievalFailed", "UserNotAuthenticated" }, lines.Skip(lines.Count - 3));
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

        /// <summary>Writes the CHUID and security object again, as TestCard.WritePiv does, with an expiry date that has passed.</summary>
        private static void Expire(TestCard card)
        {
            Func<string, object[], byte[]> call = (name, args) => (byte[])typeof(TestCard).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, args);
            Func<byte[][], byte[]> concat = parts => parts.SelectMany(p => p).ToArray();
            byte[] fascn = new FascnParser().ConvertToBytes(TestCard.Fascn);
            var unsigned = concat(new[] { call("Tlv", new object[] { 0x30, fascn }), call("Tlv", new object[] { 0x34, TestCard.Guid }),
                call("Tlv", new object[] { 0x35, Encoding.ASCII.GetBytes(DateTime.Today.AddDays(-1).ToString("yyyyMMdd")) }) });
            byte[] end = { 0xFE, 0x00 };
            var chuid = concat(new[] { unsigned, call("Tlv", new object[] { 0x3E, call("Sign", new object[] { concat(new[] { unsigned, end }), false, null }) }), end });
            var lds = new DerSequence(new DerInteger(0), new AlgorithmIdentifier(NistObjectIdentifiers.IdSha256),
                new DerSequence(new DerSequence(new DerInteger(1), new DerOctetString(DigestUtilities.CalculateDigest("SHA-256", chuid))))).GetEncoded();
            card.Write("do_5FC102", call("Tlv", new object[] { 0x53, chuid }));
            card.Write("pindo_5FC106", call("Tlv", new object[] { 0x53, concat(new[] { call("Tlv", new object[] { 0xBA, new byte[] { 0x01, 0x30, 0x00 } }),
                call("Tlv", new object[] { 0xBB, call("Sign", new object[] { lds, true, null }) }), end }) }));
        }
    }
}
