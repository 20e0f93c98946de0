using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using Evsator.SecureStorage;
using PacsServiceStandIn;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PacsService.Tests
{
    /// <summary>
    /// 005's server calls, as the framework and 036's forms make them, against the PACS Service stand-in
    /// started on a free loopback port with an empty data folder.
    /// </summary>
    public class ServerCallsTests : IDisposable
    {
        private static readonly IApplicationFramework Framework = AppFramework.Init();
        private readonly string dataDir = Path.Combine(Path.GetTempPath(), "pacs-tests-" + Guid.NewGuid());
        private readonly PacsServer server;
        private readonly int port = FreePort();

        public ServerCallsTests()
        {
            server = new PacsServer(port, dataDir, null);
            server.Start();
            Framework.Configuration.ServerUrl = "127.0.0.1";
            Framework.Configuration.ServerPort = port;
            foreach (string dir in new[] { Framework.Configuration.OfflineFolder, Path.Combine(AppFramework.ApplicationDirectory, "audit") })
            {
                if (Directory.Exists(dir))
                    Directory.Delete(dir, true);
            }
        }

        public void Dispose()
        {
            server.Stop();
            Directory.Delete(dataDir, true);
        }

        [Fact]
        public void TestConnectionReachesTheServiceAndReportsAPortWhereNothingListens()
        {
            using (var form = new SynchronizeDataForm(null, Framework))
            {
                Call(form, "buttonTestConnection_Click", null, EventArgs.Empty);
                Assert.Equal("The attempted connection to the server was successful", StatusText(form));

                Framework.Configuration.ServerPort = FreePort();
                Call(form, "buttonTestConnection_Click", null, EventArgs.Empty);
                Assert.StartsWith("The attempted connection to the server was unsuccessful: ", StatusText(form));
                Assert.Contains("refused", StatusText(form), StringComparison.OrdinalIgnoreCase);
            }
        }

        [Fact]
        public void KeyManagerFetchesTheServerKeyIntoTheKeysFolder()
        {
            string keyFile = Path.Combine(AppFramework.KeysFolder, "127.0.0.1-server.pub");
            File.Delete(keyFile);

            Assert.Equal(new[] { "Test Results" }, ClosingDialogs(() => Framework.KeyManager.CheckServerConnection("127.0.0.1", port.ToString())));

            var serverKey = new CryptoProvider(File.ReadAllBytes(Path.Combine(dataDir, "server.key")), false);
            Assert.Equal(serverKey.ToByteArray(true), File.ReadAllBytes(keyFile));
        }

        [Fact]
        public void UploadedAuditSessionsAreWhatAReportReads()
        {
            var session = Framework.AuditController.Create();
            session.Fascn = "1234";
            session.PassageResult = PassageResult.Denied;
            Framework.RemoteCommunications.UploadAuditSessions(new List<IAuditSession> { session }, null);

            Directory.CreateDirectory(AppFramework.ReportsDirectory);
            File.WriteAllText(Path.Combine(AppFramework.ReportsDirectory, "Denied.sql"), "SELECT Fascn, SystemID FROM AuditLogs WHERE PassageResult = 'Denied'");
            Framework.ReportController.ReloadReports();
            var table = Framework.ReportController.GetReport("Denied").Run(Framework.RemoteCommunications);

            Assert.Equal("1234 " + Framework.LicenseController.SystemID, string.Join(" ", table.Rows.Cast<System.Data.DataRow>().Single().ItemArray));
        }

        [Fact]
        public void SynchronisationSubmitsAndRemovesOfflineRegistrationsAndUploadsAudits()
        {
            Framework.KeyManager.PubKey = Framework.RemoteCommunications.GetServerKey(Framework.LicenseController.SystemID);
            // saved as FrameworkController.RegisterLocally saves a registration the server did not take
            var card = new CardholderCredentials { CardId = "0FF11E", CardholderName = "Offline" };
            Directory.CreateDirectory(Framework.Configuration.OfflineFolder);
            string offlineFile = Path.Combine(Framework.Configuration.OfflineFolder, "127.0.0.1_20260101-120000.dat");
            var edf = new EncryptedDataFile { CryptoProvider = new CryptoProvider(Framework.KeyManager.PubKey, true) };
            edf.Set("credential", card);
            edf.Save(offlineFile);
            var session = Framework.AuditController.Create();
            session.Fascn = "5678";
            Framework.AuditController.Save(session);

            using (var form = new SynchronizeDataForm(null, Framework))
            {
                Assert.NotEqual(IntPtr.Zero, form.Handle);
                Assert.True((bool)Call(form, "SynchronizeData"));
            }

            Assert.False(File.Exists(offlineFile));
            Framework.RemoteCommunications.ValidateCard(card.CardId);
            IList<IList<object>> rows;
            IList<string> columns;
            Framework.RemoteCommunications.PerformQuery("SELECT Fascn FROM AuditLogs", out rows, out columns);
            Assert.Equal("5678", rows.Single().Single());
            Assert.Empty(Framework.AuditController.SavedAuditSessions);
        }

        [Fact]
        public void SynchronisationGoesOnPastAnUnreadableOfflineRegistrationAndOffersToDeleteIt()
        {
            Framework.KeyManager.PubKey = Framework.RemoteCommunications.GetServerKey(Framework.LicenseController.SystemID);
            Directory.CreateDirectory(Framework.Configuration.OfflineFolder);
            File.WriteAllText(Path.Combine(Framework.Configuration.OfflineFolder, "127.0.0.1_20260101-110000.dat"), "not a registration");
            string offlineFile = Path.Combine(Framework.Configuration.OfflineFolder, "127.0.0.1_20260101-120000.dat");
            var edf = new EncryptedDataFile { CryptoProvider = new CryptoProvider(Framework.KeyManager.PubKey, true) };
            edf.Set("credential", new CardholderCredentials { CardId = "0FF12E", CardholderName = "Offline" });
            edf.Save(offlineFile);

            Exception error = null;
            using (var form = new SynchronizeDataForm(null, Framework))
            {
                Assert.NotEqual(IntPtr.Zero, form.Handle);
                Assert.Equal(new[] { "Offline credentials error" }, ClosingDialogs(() => error = Record.Exception(() => Call(form, "SynchronizeData")).InnerException));
            }

            Assert.Equal("1 out of 2 failed during batch registration.", error.Message);
            Assert.False(File.Exists(offlineFile));
            Framework.RemoteCommunications.ValidateCard("0FF12E");
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int free = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return free;
        }

        private static object Call(object owner, string method, params object[] args)
        {
            return owner.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, args);
        }

        private static string StatusText(SynchronizeDataForm form)
        {
            return ((TextBox)form.GetType().GetField("statusTextBox", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).Text;
        }

        /// <summary>Runs the action while a timer closes each modal dialog it opens; returns their titles.</summary>
        private static List<string> ClosingDialogs(Action action)
        {
            var titles = new List<string>();
            using (var timer = new Timer { Interval = 200 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToList())
                    {
                        titles.Add(dialog.Text);
                        dialog.Close();
                    }
                };
                timer.Start();
                action();
            }
            return titles;
        }
    }
}
