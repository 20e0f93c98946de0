using System;
using System.IO;
using System.Linq;
using Evsator.Application.Framework;
using Xunit;

namespace Evsator.Tests
{
    /// <summary>
    /// Runs AppFramework.Init() in its own AppDomain, so each run is a fresh start of the program
    /// over the files the previous one left in the application folder.
    /// </summary>
    public class Program : MarshalByRefObject
    {
        public static T Run<T>(Func<IApplicationFramework, T> job)
        {
            var domain = AppDomain.CreateDomain("start-" + Guid.NewGuid(), null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var program = (Program)domain.CreateInstanceAndUnwrap(typeof(Program).Assembly.FullName, typeof(Program).FullName);
                return (T)program.Start(job);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        public object Start(Delegate job)
        {
            return job.DynamicInvoke(AppFramework.Init());
        }
    }

    public class FrameworkTests
    {
        private static readonly string AppDir = AppDomain.CurrentDomain.BaseDirectory;

        public FrameworkTests()
        {
            // each test starts as a first run
            foreach (var dir in new[] { "keys", "config", "audit", "reports" })
            {
                if (Directory.Exists(Path.Combine(AppDir, dir)))
                    Directory.Delete(Path.Combine(AppDir, dir), true);
            }
        }

        [Fact]
        public void FirstStartCreatesKeyAndSettingsAndASettingSurvivesARestart()
        {
            Assert.True(Program.Run(fw =>
            {
                fw.Configuration.ServerUrl = "127.0.0.1";
                fw.Configuration.Save();
                return true;
            }));
            Assert.True(File.Exists(Path.Combine(AppDir, "keys", "main.key")));
            Assert.True(File.Exists(Path.Combine(AppDir, "config", "settings.bin")));

            Assert.Equal("127.0.0.1", Program.Run(fw => fw.Configuration.ServerUrl));
        }

        [Fact]
        public void LoginChecksThePasswordAndAChangedPasswordHolds()
        {
            Assert.Equal("True False True", Program.Run(fw =>
                fw.Login("admin", "password", null) + " " + fw.Login("admin", "wrong", null) + " " + fw.Login("ADMIN", "password", "n3w")));
            Assert.Equal("False True", Program.Run(fw => fw.Login("admin", "password", null) + " " + fw.Login("admin", "n3w", null)));
        }

        [Fact]
        public void AuditSessionIsSavedExportedAndCleanedUp()
        {
            var exportDir = Path.Combine(AppDir, "audit", "export");
            var result = Program.Run(fw =>
            {
                var session = fw.AuditController.Create();
                session.Fascn = "1234";
                session.PassageResult = PassageResult.Denied;
                fw.AuditController.Save(session);
                var saved = fw.AuditController.SavedAuditSessions.Single();
                fw.AuditController.Export(Path.Combine(AppFramework.ApplicationDirectory, "audit", "export"));
                fw.AuditController.Cleanup();
                return saved.Fascn + " " + File.Exists(fw.AuditController.FileName);
            });
            Assert.Equal("1234 False", result);
            var lines = File.ReadAllLines(Directory.GetFiles(exportDir, "*.txt").Single());
            Assert.Equal(2, lines.Length);
            Assert.Contains("\"1234\"", lines[1]);
            Assert.Contains("\"Denied\"", lines[1]);
        }

        [Fact]
        public void PluginsAreFoundByFileNameAndAMissingOneIsReported()
        {
            var result = Program.Run(fw =>
            {
                var devices = fw.Configuration.CaptureDevices.ToDictionary(d => d.Name);
                string error;
                try
                {
                    fw.Configuration.SetCaptureDevice(devices["Identix Capture Device"]);
                    error = "none";
                }
                catch (FileNotFoundException)
                {
                    error = "missing";
                }
                return devices["MorphoTrak Capture Device"].Verify() + " " + devices["Identix Capture Device"].Verify() + " " + error;
            });
            Assert.Equal("True False missing", result);
        }

        [Fact]
        public void WithoutAKeyTheProductIsUnlicensedAndShowsItsSystemId()
        {
            var result = Program.Run(fw => fw.LicenseController.IsLicensed + " " + fw.LicenseController.IsPlusLicensed + " " + fw.LicenseController.SystemID);
            var parts = result.Split(' ');
            Assert.Equal("False", parts[0]);
            Assert.Equal("False", parts[1]);
            Assert.Matches("^[A-Z2-7]{7}$", parts[2]);
        }

        [Fact]
        public void ReportFileIsKeptAndListed()
        {
            Directory.CreateDirectory(Path.Combine(AppDir, "reports"));
            File.WriteAllText(Path.Combine(AppDir, "reports", "Cards.sql"), "SELECT * FROM Cards");
            Assert.Equal("Cards: SELECT * FROM Cards", Program.Run(fw =>
            {
                var report = fw.ReportController.GetReport("cards");
                return report.Name + ": " + report.Query;
            }));
        }

        [Fact]
        public void ACorruptSettingsFileLetsInitRunAndFailsTheFirstRead()
        {
            Program.Run(fw => fw.Configuration.ServerUrl);
            var settings = Path.Combine(AppDir, "config", "settings.bin");
            var bytes = File.ReadAllBytes(settings);
            for (int i = 16; i < bytes.Length; i++)
                bytes[i] ^= 0x5A;
            File.WriteAllBytes(settings, bytes);

            // Init() does not open settings.bin; the first read of the configuration fails, as the
            // container's secret key can't be unwrapped, and the file is left as it is.
            Assert.Equal("started CryptographicException", Program.Run(fw =>
            {
                try { return "started " + fw.Configuration.ServerUrl; }
                catch (Exception e) { return "started " + e.GetType().Name; }
            }));
            Assert.Equal(bytes, File.ReadAllBytes(settings));
        }

        /// <summary>The users import's CSV: a comment ends its record at the line end, and a blank line is skipped.</summary>
        [Fact]
        public void CsvRecordsEndAtACommentAndGoOnAfterABlankLine()
        {
            var csv = new Evsator.Application.Framework.Csv.SimpleCsvParser(new StringReader("UserId,Name\nann,Ann # first\nbob,Bob\n\ncid,Cid\n"));
            Assert.Equal(new[] { "UserId", "Name" }, csv.Read());
            Assert.Equal(new[] { "ann", "Ann" }, csv.Read());
            Assert.Equal(new[] { "bob", "Bob" }, csv.Read());
            Assert.Equal(new[] { "cid", "Cid" }, csv.Read());
            Assert.Null(csv.Read());
        }
    }
}
