using System;
using System.Data.SqlClient;
using System.IO;
using System.Security.Cryptography;
using SqlServerStandIn;
using Xunit;

namespace VelocityCertCheck.Tests
{
    /// <summary>The SQL Server stand-in on 127.0.0.1 with a fresh Velocity database from 008's schema.</summary>
    public class VelocityDbFixture : IDisposable
    {
        public readonly TdsServer Server;
        readonly string dir = Path.Combine(Path.GetTempPath(), "VelocityCertCheckTests" + Guid.NewGuid().ToString("N"));

        public VelocityDbFixture()
        {
            Directory.CreateDirectory(dir);
            string users = Path.Combine(dir, "ntlm_users");
            File.WriteAllText(users, "TESTDOMAIN:tester:secret\n");
            Environment.SetEnvironmentVariable("NTLM_USER_FILE", users);
            string schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../008_CCServer/schema");
            Server = new TdsServer(0, Path.Combine(dir, "data"), schema);
            Server.Start();
        }

        public string ServerName { get { return "127.0.0.1," + Server.Port; } }

        public CDb NewDb() { return new CDb("Velocity Users", "role password", "Velocity", ServerName); }

        public object Exec(string sql, params object[] values)
        {
            using (var conn = new SqlConnection("Server=" + ServerName + ";Database=Velocity;Trusted_Connection=yes;Pooling=False"))
            using (var cmd = new SqlCommand(sql, conn))
            {
                conn.Open();
                for (int i = 0; i < values.Length; i++) { cmd.Parameters.AddWithValue("@p" + i, values[i]); }
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>A user, and a certificate row of theirs keyed by the certificate's SHA-256 in hex.</summary>
        public byte[] AddUserCert(long hostUserId, string first, string last, string certStatus)
        {
            byte[] cert = Guid.NewGuid().ToByteArray();
            string hash = BitConverter.ToString(SHA256.Create().ComputeHash(cert)).Replace("-", "").ToLowerInvariant();
            Exec("INSERT INTO Users (HostUserId, FirstName, LastName) VALUES (@p0, @p1, @p2)", hostUserId, first, last);
            Exec("INSERT INTO UserCertificates (HostUserId, CertificateType, SHA256, CertStatus) VALUES (@p0, 'PIV', @p1, @p2)", hostUserId, hash, certStatus);
            return cert;
        }

        public void Dispose()
        {
            Server.Stop();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }
    }

    public class CertCheckTests : IClassFixture<VelocityDbFixture>
    {
        readonly VelocityDbFixture fx;
        public CertCheckTests(VelocityDbFixture fx) { this.fx = fx; }

        bool found; CertCheck.enCertStatus status; long hostUserId; string first, last, error;

        bool Validate(byte[] cert)
        {
            return CertCheck.ValidateVelocityCert(fx.NewDb(), cert, ref found, ref status, ref hostUserId, ref first, ref last, ref error);
        }

        [Fact]
        public void FoundCertWithoutStatusFails()
        {
            byte[] cert = fx.AddUserCert(9, "No", "Status", "");

            Assert.False(Validate(cert));
            Assert.True(found);
            Assert.Equal("Cert status has not been set", error);
        }

        [Fact]
        public void UpdateVelocityCertStatusWritesStatusLetters()
        {
            byte[] cert = fx.AddUserCert(10, "Sched", "Uled", "A");
            int count = 0; string err = "";

            Assert.True(fx.NewDb().UpdateVelocityCertStatus(cert, 10, CertCheck.enCertStatus.Skipped, CertCheck.enLastCheckStatus.Incomplete, ref count, ref err), err);
            Assert.Equal(1, count);
            Assert.Equal("O", fx.Exec("SELECT CertStatus FROM UserCertificates WHERE HostUserId = @p0", 10));
            Assert.Equal("U", fx.Exec("SELECT LastCheckStatus FROM UserCertificates WHERE HostUserId = @p0", 10));
            Assert.NotEqual(DBNull.Value, fx.Exec("SELECT LastCheckDate FROM UserCertificates WHERE HostUserId = @p0", 10));
        }
    }
}
