using System;
using System.IO;
using System.Reflection;
using CompactFormatter;
using Evsator.Application.Framework;
using Org.BouncyCastle.Crypto.Parameters;
using Xunit;

namespace EvsatorApplicationFramework.Tests
{
    public class FilesTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "EvsatorApplicationFramework.Tests", Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(_dir)) Directory.Delete(_dir, true);
        }

        [Fact]
        public void SettingsAreWrittenToTheFileAndReadBack()
        {
            string file = Path.Combine(_dir, "config", "settings.conf");
            var settings = new Settings(file);
            settings["license.ABC"] = "KEY=1";
            settings["RedactLogData"] = true;
            settings["Port"] = 10100;

            Assert.Contains("license.ABC=KEY=1", File.ReadAllLines(file));
            File.AppendAllText(file, "keyspath=/tmp/keys" + Environment.NewLine + "no separator" + Environment.NewLine);
            var reread = new Settings(file);

            Assert.Equal("KEY=1", reread.GetString("LICENSE.abc"));
            Assert.True(reread.GetBool("RedactLogData"));
            Assert.Equal(10100, reread.GetInt("Port", 0));
            Assert.Equal("/tmp/keys", reread.GetString("keyspath"));
            Assert.Equal(7, reread.GetInt("missing", 7));
        }

        [Fact]
        public void KeyPairLoaderCreatesTheStoreOnceAndReloadsIt()
        {
            string pfx = Path.Combine(_dir, "PACSService.pfx");
            Directory.CreateDirectory(_dir);

            var created = KeyPairLoader.LoadCertificate(pfx, "secret");
            Assert.True(File.Exists(Path.ChangeExtension(pfx, "cer")));
            Assert.Equal("CN=PACSService", created.Subject);

            var reloaded = KeyPairLoader.LoadCertificate(pfx, "secret");
            Assert.Equal(created.Thumbprint, reloaded.Thumbprint);

            KeyPairLoader.LoadKeyPair(pfx, "secret", out var certificate, out var privateKey);
            Assert.Equal(created.GetRawCertData(), certificate.GetEncoded());
            Assert.Equal(((RsaKeyParameters)certificate.GetPublicKey()).Modulus, ((RsaPrivateCrtKeyParameters)privateKey).Modulus);
        }

        [Fact]
        public void SerializedConnectionParamsLeaveTheirDatabaseManagerOut()
        {
            var original = new DatabaseConnectionParams("System.Data.SqlClient", "Data Source=127.0.0.1;Initial Catalog=certificates;Integrated Security=true");
            Assert.NotNull(original.DatabaseManager);
            var credentials = new CardholderCredentials { CardId = "12345678", ExpirationDate = new DateTime(2030, 1, 2) };
            credentials.Certificates.Add(new Certificate("X.509 Certificate for Card Authentication", new byte[] { 1, 2, 3 }, true));
            var graph = new System.Collections.Generic.Dictionary<string, object>
            {
                { "db", original }, { "again", original }, { "card", credentials }, { "types", new[] { CardType.PIV, CardType.TWIC } }
            };

            var stream = new MemoryStream();
            new CompactFormatterPlus().Serialize(stream, graph);
            stream.Position = 0;
            var copy = (System.Collections.Generic.Dictionary<string, object>)new CompactFormatterPlus().Deserialize(stream);

            var db = (DatabaseConnectionParams)copy["db"];
            Assert.Same(db, copy["again"]);
            Assert.Equal(original.Provider, db.Provider);
            Assert.Equal(original.ConnectionString, db.ConnectionString);
            Assert.Null(typeof(DatabaseConnectionParams).GetField("_databaseManager", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(db));
            var card = (CardholderCredentials)copy["card"];
            Assert.Equal(credentials.ExpirationDate, card.ExpirationDate);
            Assert.Equal(new byte[] { 1, 2, 3 }, Assert.Single(card.Certificates).Content);
            Assert.Equal(new[] { CardType.PIV, CardType.TWIC }, copy["types"]);
        }
    }
}
