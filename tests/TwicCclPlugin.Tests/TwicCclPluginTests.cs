using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins;
using Xunit;

namespace TwicCclPlugin.Tests
{
    /// <summary>
    /// Runs the plug-in as 005 loads it ("TWIC CCL Plugin.dll" in the application folder), on a CCL
    /// made here: two records and one line shorter than a record.
    /// </summary>
    public class TwicCclPluginTests
    {
        private const string Listed = "70999999000001111234567890123451";
        private const string Unlisted = "70998888000002221234567890123452";
        private static readonly IApplicationFramework Framework = FirstStart();
        private static readonly string Dir = Path.Combine(AppFramework.ApplicationDirectory, "ccl-tests");
        private static readonly string CclFile = Path.Combine(Dir, "CCL.CSV");
        private static readonly string Md5File = Path.Combine(Dir, "CCL.CSV.MD5");

        public TwicCclPluginTests()
        {
            Directory.CreateDirectory(Dir);
            string csv = Hex(Listed) + ",20240101,CANCELLED\r\n" + Hex("70997777000003331234567890123453") + ",20240101,CANCELLED\r\nshort line\r\n";
            File.WriteAllText(CclFile, csv);
            File.WriteAllText(Md5File, string.Concat(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(csv)).Select(b => b.ToString("x2"))) + "\n");
            if (File.Exists(TWICCCLPlugin.DbFile))
                File.Delete(TWICCCLPlugin.DbFile);
        }

        /// <summary>
        /// Each test run starts the framework as a first run: a stored ApplicationConfiguration comes
        /// back with a null list of blacklist plug-ins.
        /// </summary>
        private static IApplicationFramework FirstStart()
        {
            foreach (var dir in new[] { "keys", "config" })
            {
                if (Directory.Exists(Path.Combine(AppFramework.ApplicationDirectory, dir)))
                    Directory.Delete(Path.Combine(AppFramework.ApplicationDirectory, dir), true);
            }
            return AppFramework.Init();
        }

        private static string Hex(string fascn)
        {
            return string.Concat(new FascnParser().ConvertToBytes(fascn).Select(b => b.ToString("X2")));
        }

        private static IBlacklistPlugin LoadPlugin(string url, string md5, int warnHours = 24)
        {
            Framework.Configuration.Set(TWICCCLPlugin.CONFIG_KEY, new TWICCCLPlugin.TwicCclConfigData { url = url, md5 = md5, warnHours = warnHours, autoDownload = true });
            Framework.Configuration.SetBlacklistPlugins(Framework.Configuration.BlacklistPlugins.Where(p => p.Name == "TWIC CCL Plugin").ToList());
            return Framework.Configuration.BlacklistPlugin.Single();
        }

        private static CardholderCredentials Card(string fascn, int days = 30)
        {
            return new CardholderCredentials { CardId = fascn, ExpirationDate = DateTime.Today.AddDays(days) };
        }

        [Fact]
        public void UpdateBuildsTheListFromTheCsvAndSetsLastUpdate()
        {
            LoadPlugin(new Uri(CclFile).AbsoluteUri, new Uri(Md5File).AbsoluteUri).Update(null);

            using (var conn = new System.Data.SQLite.SQLiteConnection("Data Source=" + TWICCCLPlugin.DbFile))
            {
                conn.Open();
                var cmd = conn.CreateCommand();
                cmd.CommandText = "SELECT COUNT(*) FROM CclEntries WHERE FASCN IN (@a, @b)";
                cmd.Parameters.AddWithValue("@a", Hex(Listed));
                cmd.Parameters.AddWithValue("@b", Hex("70997777000003331234567890123453"));
                Assert.Equal(2L, cmd.ExecuteScalar());
                cmd.CommandText = "SELECT COUNT(*) FROM CclEntries";
                Assert.Equal(2L, cmd.ExecuteScalar());
            }
            Assert.InRange(TWICCCLPlugin.LastUpdate, DateTime.Now.AddMinutes(-1), DateTime.Now);
        }

        [Fact]
        public void VerifyRefusesAListedCardPassesOthersSkipsNonTwicAndFailsExpired()
        {
            TWICCCLPlugin.CacheCcl(new Uri(CclFile).AbsoluteUri, null);
            var plugin = LoadPlugin(new Uri(CclFile).AbsoluteUri, null);
            var session = Framework.AuditController.Create();

            var refused = Assert.Throws<BlacklistVerificationException>(() => plugin.Verify(Card(Listed), false, session));
            Assert.Equal("FASC-N is on the CCL.", refused.Message);
            Assert.Equal(TwicCclResults.Found, session.TwicCclResult);

            plugin.Verify(Card(Unlisted), false, session);
            Assert.Equal(TwicCclResults.NotFound, session.TwicCclResult);

            session.TwicCclResult = TwicCclResults.NotChecked;
            plugin.Verify(Card("29982B2BE8744E068A4C8D14940F2CB1"), false, session);
            Assert.Equal(TwicCclResults.NotChecked, session.TwicCclResult);

            Assert.Equal("Card is expired", Assert.Throws<BlacklistVerificationException>(() => plugin.Verify(Card(Unlisted, -1), false, session)).Message);
        }

        [Fact]
        public void VerifyDownloadsAStaleListFirstOverHttp()
        {
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            var port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            var prefix = "http://127.0.0.1:" + port + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            int requests = 0;
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch (Exception) { return; }
                    Interlocked.Increment(ref requests);
                    var body = File.ReadAllBytes(ctx.Request.Url.AbsolutePath.EndsWith(".MD5") ? Md5File : CclFile);
                    ctx.Response.Headers["Set-Cookie"] = "session=1; path=/";
                    ctx.Response.OutputStream.Write(body, 0, body.Length);
                    ctx.Response.Close();
                }
            }) { IsBackground = true }.Start();
            try
            {
                var plugin = LoadPlugin(prefix + "CCL.CSV", prefix + "CCL.CSV.MD5");
                var e = Assert.Throws<BlacklistVerificationException>(() => plugin.Verify(Card(Listed), false, Framework.AuditController.Create()));
                Assert.Equal("FASC-N is on the CCL.", e.Message);
                Assert.Equal(4, requests);
            }
            finally
            {
                listener.Close();
            }
        }

        [Fact]
        public void AnMd5ThatDoesNotMatchBuildsNoListAndIsReported()
        {
            File.WriteAllText(Md5File, "00000000000000000000000000000000\n");
            var plugin = LoadPlugin(new Uri(CclFile).AbsoluteUri, new Uri(Md5File).AbsoluteUri, 0);

            Assert.Equal("Not a valid TWIC CCL (MD5).", Assert.Throws<Exception>(() => plugin.Update(null)).Message);
            Assert.Equal(default(DateTime), TWICCCLPlugin.LastUpdate);
        }

        [Fact]
        public void SettingsControlSavesItsSettingsThroughTheConfigurationSerializer()
        {
            var control = LoadPlugin(TWICCCLPlugin.DEFAULT_URL, TWICCCLPlugin.DEFAULT_MD5).BlacklistControl;
            control.ReadBlacklistConfig(Framework.Configuration);
            control.Controls.OfType<TextBox>().First().Text = "file:///tmp/other.csv";
            control.Controls.OfType<NumericUpDown>().Last().Value = 5;
            control.Controls.OfType<CheckBox>().Last().Checked = false;
            control.WriteBlacklistConfig(Framework.Configuration);

            var saved = (TWICCCLPlugin.TwicCclConfigData)((ConfigurationSerializer)Framework.ConfigSerializer).GetNoCache(TWICCCLPlugin.CONFIG_KEY);
            Assert.Equal("file:///tmp/other.csv " + TWICCCLPlugin.DEFAULT_MD5 + " 24 5 False",
                string.Join(" ", saved.url, saved.md5, saved.warnHours, saved.downloadHours, saved.autoDownload));
        }
    }
}
