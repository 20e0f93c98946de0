// Tests of the SQL Server stand-in: a SqlConnection with Trusted_Connection=yes (NTLM through gss-ntlmssp) against the schema of 008_CCServer/schema.
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using SqlServerStandIn;
using Xunit;

namespace SqlServer.Tests
{
    public sealed class SqlServerTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "SqlServerTests." + Guid.NewGuid().ToString("N"));
        readonly TdsServer server;

        public SqlServerTests()
        {
            Directory.CreateDirectory(dir);
            string ntlm = Path.Combine(dir, "ntlm.txt");
            File.WriteAllText(ntlm, "WORKGROUP:user:password\n");
            Environment.SetEnvironmentVariable("NTLM_USER_FILE", ntlm);
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(root, "008_CCServer", "schema"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
            server = new TdsServer(0, Path.Combine(dir, "data"), Path.Combine(root, "008_CCServer", "schema"));
            server.Start();
        }

        public void Dispose()
        {
            server.Stop();
            SqlConnection.ClearAllPools();
        }

        SqlConnection Open(string db = "Velocity")
        {
            var conn = new SqlConnection("Server=127.0.0.1," + server.Port + ";Database=" + db + ";Trusted_Connection=yes;Connect Timeout=10");
            conn.Open();
            return conn;
        }

        static object Scalar(SqlConnection conn, string sql) { return new SqlCommand(sql, conn).ExecuteScalar(); }

        [Fact]
        public void InsertAndSelectBackThroughTheCodesSqlForms()
        {
            using (var conn = Open("NORNETROListener"))
            {
                // the code's forms: db..table, GetDate(), a US date literal, INSERT then SELECT @@IDENTITY in one batch
                object id = Scalar(conn, "INSERT INTO Velocity..Users (FirstName, LastName) VALUES (N'Ann', 'O''Hara') SELECT @@IDENTITY AS NewId");
                Assert.Equal(1, Convert.ToInt32(id));
                Assert.Equal(1, new SqlCommand("INSERT INTO NORNETROListener..Log_ReaderThread (Message,[DateTime]) VALUES ('started', '5/6/2024 7:08:09 PM')", conn).ExecuteNonQuery());
                using (var r = new SqlCommand("SELECT TOP 1 u.HostUserId, u.FirstName, u.LastName FROM [Velocity].[dbo].Users u WHERE u.HostUserId=" + id, conn).ExecuteReader())
                {
                    Assert.True(r.Read());
                    Assert.Equal(1, r.GetInt32(0));
                    Assert.Equal("Ann", r.GetString(1));
                    Assert.Equal("O'Hara", r.GetString(2));
                }
                // text compares without regard to case, as under SQL Server's default collation
                Assert.Equal(1, Convert.ToInt32(Scalar(conn, "SELECT Count(*) FROM Velocity..Users WHERE LastName = 'o''hara'")));
                Assert.Equal(new DateTime(2024, 5, 6, 19, 8, 9), Scalar(conn, "SELECT [DateTime] FROM dbo.Log_ReaderThread WHERE [DateTime] >= '5/6/2024 7:00:00 PM'"));
            }
        }

        [Fact]
        public void ParameterisedBinaryInsertReadsBackTheSameBytes()
        {
            var small = new byte[] { 0, 1, 2, 255 };
            var large = Enumerable.Range(0, 20000).Select(i => (byte)i).ToArray();
            using (var conn = Open())
            {
                foreach (var image in new[] { small, large })
                {
                    var cmd = new SqlCommand("INSERT INTO Velocity..UserImages (Image) VALUES (@image) SELECT @@IDENTITY AS NewUserImageID", conn);
                    cmd.Parameters.Add("@image", SqlDbType.Binary).Value = image;
                    cmd.Parameters["@image"].Size = image.Length;
                    object id = cmd.ExecuteScalar();
                    var select = new SqlCommand("SELECT Image FROM UserImages WHERE UserImageId=@id", conn);
                    select.Parameters.AddWithValue("@id", Convert.ToInt32(id));
                    Assert.Equal(image, (byte[])select.ExecuteScalar());
                }
                var dated = new SqlCommand("INSERT INTO FICAMValidationConfigurationLog (CardProfileID, StartTime, [Type]) VALUES (@CardProfileID, @StartTime, @Type); Select IDENT_CURRENT('[FICAMValidationConfigurationLog]');", conn);
                dated.Parameters.Add("@CardProfileID", SqlDbType.Int).Value = 3;
                dated.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = new DateTime(2024, 1, 2, 3, 4, 5, 500);
                dated.Parameters.Add("@Type", SqlDbType.TinyInt).Value = 2;
                Assert.Equal(1, Convert.ToInt32(dated.ExecuteScalar()));
                Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5, 500), Scalar(conn, "SELECT [StartTime] FROM [FICAMValidationConfigurationLog] WHERE [Type] = '2' Order By StartTime DESC"));
            }
        }

        [Fact]
        public void AppRoleAsRpcAndAsBatchThenStoredProcedure()
        {
            using (var conn = Open())
            {
                var role = new SqlCommand("sp_SetAppRole", conn) { CommandType = CommandType.StoredProcedure };
                role.Parameters.AddWithValue("@RoleName", "Velocity Users");
                role.Parameters.AddWithValue("@Password", "secret");
                role.ExecuteNonQuery();
                new SqlCommand("sp_setAppRole 'Velocity Users','secret'", conn).ExecuteNonQuery();

                var sp = new SqlCommand("sp_InsertOperatorDetailLog", conn) { CommandType = CommandType.StoredProcedure };
                sp.Parameters.AddWithValue("@OperatorName", "op");
                sp.Parameters.AddWithValue("@DateTime", DateTime.Now);
                sp.Parameters.AddWithValue("@ActionTaken", "saved");
                sp.ExecuteNonQuery();
                Assert.Equal("saved", Scalar(conn, "SELECT ActionTaken FROM OperatorDetailLog WHERE OperatorName = 'op'"));
            }
        }

        [Fact]
        public void ConditionalInsertAndAddColumnsScriptFollowTheExistingRows()
        {
            using (var conn = Open())
            {
                const string sql = "if not exists (select * from [PIVCertCheckingServiceConfig] where [Property] = 'EvsaTorSystemID' AND [Application] = 'certCheckApi') insert into [PIVCertCheckingServiceConfig] ([Application], [Property], [Value], [CardProfileID]) values (@Application, @property, @value, @CardProfileID);";
                for (int i = 0; i < 2; i++)
                {
                    var cmd = new SqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("@Application", "certCheckApi");
                    cmd.Parameters.AddWithValue("@Property", "EvsaTorSystemID");
                    cmd.Parameters.AddWithValue("@Value", "id" + i);
                    cmd.Parameters.AddWithValue("@CardProfileID", 0);
                    cmd.ExecuteNonQuery();
                }
                Assert.Equal("id0", Scalar(conn, "SELECT [Value] FROM PIVCertCheckingServiceConfig WHERE [Property] = 'EvsaTorSystemID'"));

                var script = "DECLARE @intLoop int\r\nSELECT @intLoop = 1\r\nWHILE @intLoop <= 2\r\nBEGIN\r\n SELECT @strField = CASE @intLoop WHEN 1 THEN 'SHA256' WHEN 2 THEN 'Extra' END\r\n" +
                    " SELECT @strSql = CASE @intLoop WHEN 1 THEN 'ALTER TABLE UserCertificates ADD SHA256 nvarchar(64)' WHEN 2 THEN 'ALTER TABLE UserCertificates ADD Extra nvarchar(1)' END\r\nEND";
                var ds = new DataSet();
                new SqlDataAdapter(script, conn).Fill(ds);
                Assert.Equal(new[] { "SHA256 already exists", "Extra successfully added" }, ds.Tables.Cast<DataTable>().Select(t => (string)t.Rows[0][0]));
                Assert.Equal(0, Convert.ToInt32(Scalar(conn, "SELECT Count(*) FROM UserCertificates WHERE Extra IS NULL")));
            }
        }

        [Fact]
        public void FailuresComeBackAsSqlExceptions()
        {
            using (var conn = Open())
            {
                Assert.Throws<SqlException>(() => new SqlCommand("SELECT NoSuchColumn FROM Users", conn).ExecuteScalar());
                Assert.Throws<SqlException>(() => new SqlCommand("sp_NoSuchProcedure", conn) { CommandType = CommandType.StoredProcedure }.ExecuteNonQuery());
                Assert.Equal(0, Convert.ToInt32(Scalar(conn, "SELECT Count(*) FROM Users")));
            }
            Assert.Throws<SqlException>(() => Open("NoSuchDatabase"));
        }
    }
}
