using System;
using System.IO;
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
            Assert.True(reread.GetBool("missing", true));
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
    }
}
