using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Win32;
using SqlServerStandIn;
using Xunit;

namespace ZalnoRel.Tests
{
    /// <summary>cSMO against the SQL Server stand-in, the instance named in the registry as cSMO reads it.</summary>
    public class SmoTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "ZalnoRelTests" + Guid.NewGuid().ToString("N"));
        readonly TdsServer server;
        readonly cSMO smo = new cSMO();
        readonly List<string> errors = new List<string>(), log = new List<string>();
        int completed;

        public SmoTests()
        {
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "ntlm_users"), "TESTDOMAIN:tester:secret\n");
            Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(dir, "ntlm_users"));
            server = new TdsServer(0, Path.Combine(dir, "data"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../008_CCServer/schema"));
            server.Start();
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client", "SQL Server", Instance);
            smo.OnError += e => errors.Add(e);
            smo.OnLogMessage += m => log.Add(m);
            smo.ProgressComplete += e => { };
            smo.OperationComplete += () => completed++;
        }

        string Instance { get { return "127.0.0.1," + server.Port; } }

        object Exec(string sql)
        {
            using (var conn = new SqlConnection("Server=" + Instance + ";Database=Velocity;Trusted_Connection=yes;Pooling=False"))
            using (var cmd = new SqlCommand(sql, conn))
            {
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        [Fact]
        public void BackupThenRestoreBringsTheChangedRowBack()
        {
            Exec("INSERT INTO MiscProperties (Name, Value) VALUES ('Setting', 'kept')");
            smo.BackupDB("Velocity", "velocity.bak");
            Exec("UPDATE MiscProperties SET Value = 'changed' WHERE Name = 'Setting'");
            smo.RestoreDB("Velocity", "velocity.bak");

            Assert.Empty(errors);
            Assert.Contains("Backup Verified!", log);
            Assert.Equal(2, completed);
            Assert.Equal("kept", Exec("SELECT Value FROM MiscProperties WHERE Name = 'Setting'"));
        }

        [Fact]
        public void RestoreFromAMissingFileRaisesTheErrorAndKeepsTheDatabase()
        {
            Exec("INSERT INTO MiscProperties (Name, Value) VALUES ('Setting', 'kept')");
            smo.RestoreDB("Velocity", "missing.bak");

            Assert.Single(errors);
            Assert.StartsWith("Backup file not found: ", errors[0]);
            Assert.Equal("kept", Exec("SELECT Value FROM MiscProperties WHERE Name = 'Setting'"));
        }

        [Fact]
        public void RestoreFromADamagedFileRaisesTheErrorAndKeepsTheDatabase()
        {
            Exec("INSERT INTO MiscProperties (Name, Value) VALUES ('Setting', 'kept')");
            smo.BackupDB("Velocity", "damaged.bak");
            File.WriteAllText(Directory.GetFiles(dir, "damaged.bak", SearchOption.AllDirectories)[0], "not a backup");
            smo.RestoreDB("Velocity", "damaged.bak");

            Assert.Single(errors);
            Assert.Contains("damaged.bak", errors[0]);
            Assert.Equal("kept", Exec("SELECT Value FROM MiscProperties WHERE Name = 'Setting'"));
        }

        public void Dispose()
        {
            server.Stop();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }
    }
}
