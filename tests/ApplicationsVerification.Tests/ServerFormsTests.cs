using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.Applications.Verification;
using LicenseServerStandIn;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;
using static ApplicationsVerification.Tests.UiTestsHelper;

namespace ApplicationsVerification.Tests
{
	/// <summary>The forms that ask a server: the PACS Service stand-in, the licence server stand-in, an update server.</summary>
	public class ServerFormsTests
	{
		[Fact]
		public void ReportsFormRunsAReportThroughThePacsServiceAndExportsCsv()
		{
			var framework = Framework;
			var data = Path.Combine(Path.GetTempPath(), "pacs-reports-" + Guid.NewGuid().ToString("N"));
			var listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			int port = ((IPEndPoint) listener.LocalEndpoint).Port;
			listener.Stop();
			var server = Process.Start(new ProcessStartInfo("mono", "PacsService.exe --port " + port + " --data " + data)
			{
				WorkingDirectory = Path.Combine(AppFramework.ApplicationDirectory, "../../../../stubs/PacsService/bin/Debug"),
				UseShellExecute = false,
				RedirectStandardOutput = true,
			});
			// It says so once it listens.
			server.StandardOutput.ReadLine();
			try
			{
				framework.Configuration.ServerUrl = "127.0.0.1";
				framework.Configuration.ServerPort = port;
				var session = framework.AuditController.Create();
				session.Fascn = "4321";
				framework.RemoteCommunications.UploadAuditSessions(new System.Collections.Generic.List<IAuditSession> { session }, null);
				File.WriteAllText(Path.Combine(AppFramework.ReportsDirectory, "Fascns.sql"), "SELECT Fascn FROM AuditLogs");
				framework.ReportController.ReloadReports();
				var csv = Path.Combine(data, "report.csv");

				var form = new ReportsForm(framework);
				form.Show();
				Get<ListView>(form, "reportsListView").Items["Fascns"].Selected = true;
				var messages = Answering(() => Click(form, "exportToolStripMenuItem_Click"), dialog =>
				{
					var export = dialog as ExportToCSV;
					if (export == null)
					{
						return false;
					}
					export.FileName = csv;
					((Button) export.AcceptButton).PerformClick();
					return true;
				});
				form.Dispose();

				Assert.Empty(messages);
				Assert.Equal(new[] { "Fascn", "4321" }, File.ReadAllLines(csv));
			}
			finally
			{
				server.Kill();
				server.WaitForExit();
				Directory.Delete(data, true);
			}
		}

		/// <summary>File > New... > OK saves the report in the reports folder shipped beside the program.</summary>
		[Fact]
		public void ANewReportIsSavedInTheShippedReportsFolder()
		{
			var form = new ReportsForm(Framework);
			form.Show();
			string saved = Path.Combine(AppFramework.ReportsDirectory, "New Report.sql");
			try
			{
				var messages = Answering(() => Click(form, "newToolStripMenuItem_Click"));
				form.Dispose();

				Assert.Equal(new[] { "Report Editor" }, messages.Select(m => m.Split(':')[0]));
				Assert.Equal("SELECT * FROM AuditLogs;", File.ReadAllText(saved));
			}
			finally
			{
				File.Delete(saved);
			}
		}

		[Fact]
		public void SoftwareUpdateFormAsksTheUpdateServerAndReportsNoUpdate()
		{
			var listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			string request = null;
			var serving = new Thread(() =>
			{
				// The update server: answers the version it holds, here the one that runs.
				try
				{
					using (var client = listener.AcceptTcpClient())
					using (var tls = new SslStream(client.GetStream()))
					{
						tls.AuthenticateAsServer(SelfSignedCertificate(), false, System.Security.Authentication.SslProtocols.Tls12, false);
						var reader = new StreamReader(tls, Encoding.ASCII);
						request = reader.ReadLine();
						while (!string.IsNullOrEmpty(reader.ReadLine()))
						{
						}
						var body = AppFramework.ApplicationVersion + "\n";
						var answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n" + body);
						tls.Write(answer, 0, answer.Length);
					}
				}
				catch (SocketException)
				{
					// stopped before the form asked
				}
			}) { IsBackground = true };
			serving.Start();
			var validation = ServicePointManager.ServerCertificateValidationCallback;
			ServicePointManager.ServerCertificateValidationCallback = (s, c, ch, e) => true;
			try
			{
				var form = new SoftwareUpdateForm(null, Framework);
				form.Show();
				Get<TextBox>(form, "textBoxServer").Text = "127.0.0.1:" + ((IPEndPoint) listener.LocalEndpoint).Port;
				var messages = Answering(() =>
				{
					Click(form, "buttonCheck_Click");
					for (int i = 0; i < 100 && Get<Label>(form, "labelLatest").Text == "Checking..."; i++)
					{
						Pump(100);
					}
				});

				Assert.Empty(messages);
				Assert.Equal("GET /latest-desktop/?action=query&product=desktop HTTP/1.1", request);
				Assert.Equal(AppFramework.ApplicationVersion, Get<Label>(form, "labelLatest").Text);
				Assert.False(Get<Button>(form, "buttonDownload").Enabled);
				form.Dispose();
			}
			finally
			{
				ServicePointManager.ServerCertificateValidationCallback = validation;
				listener.Stop();
			}
		}

		[Fact]
		public void LicenseFormDownloadIsRefusedByTheLicenseServer()
		{
			var framework = Framework;
			var server = new LicenseServer(0).Start();
			var proxy = WebRequest.DefaultWebProxy;
			WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + server.Port);
			try
			{
				var form = new LicenseForm(framework, false);
				form.Show();
				string status = null;
				Answering(() => Click(form, "buttonDownload_Click"), dialog =>
				{
					if (!(dialog is LicenseKeyDownloadForm))
					{
						return false;
					}
					dialog.Controls.OfType<FlowLayoutPanel>().Single().Controls.OfType<Button>().Single(b => b.Text == "Download").PerformClick();
					status = dialog.Controls.OfType<Label>().Single().Text;
					dialog.Close();
					return true;
				});
				Answering(() => Click(form, "cancelButton_Click"));
				form.Dispose();

				Assert.StartsWith("Failed to download the license key: ", status);
				Assert.Contains("403", status);
				Assert.Contains("license-server.example/license/?machineid=", server.LastRequest);
				Assert.False(framework.LicenseController.IsLicensed);
			}
			finally
			{
				WebRequest.DefaultWebProxy = proxy;
				server.Stop();
			}
		}

		private static X509Certificate2 SelfSignedCertificate()
		{
			var generator = new RsaKeyPairGenerator();
			generator.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
			var keys = generator.GenerateKeyPair();
			var certificate = new X509V3CertificateGenerator();
			certificate.SetSerialNumber(BigInteger.One);
			certificate.SetIssuerDN(new X509Name("CN=127.0.0.1"));
			certificate.SetSubjectDN(new X509Name("CN=127.0.0.1"));
			certificate.SetNotBefore(DateTime.UtcNow.AddDays(-1));
			certificate.SetNotAfter(DateTime.UtcNow.AddDays(1));
			certificate.SetPublicKey(keys.Public);
			var store = new Pkcs12StoreBuilder().Build();
			store.SetKeyEntry("update", new AsymmetricKeyEntry(keys.Private),
				new[] { new X509CertificateEntry(certificate.Generate(new Asn1SignatureFactory("SHA256WITHRSA", keys.Private))) });
			using (var pfx = new MemoryStream())
			{
				store.Save(pfx, "update".ToCharArray(), new SecureRandom());
				return new X509Certificate2(pfx.ToArray(), "update", X509KeyStorageFlags.Exportable);
			}
		}
	}
}
