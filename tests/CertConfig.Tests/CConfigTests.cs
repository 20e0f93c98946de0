using System;
using System.IO;
using System.Xml;
using CertConfig;
using Xunit;

namespace CertConfig.Tests
{
    public class CConfigTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "CertConfigTests_" + Guid.NewGuid().ToString("N"));

        public CConfigTests()
        {
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        private string WriteConfig(string xml)
        {
            string path = Path.Combine(_dir, "config.xml");
            File.WriteAllText(path, xml);
            return path;
        }

        private static XmlDocument Load(CConfig.enCertApplication eApp, string file, out XmlNode root, out XmlNode app,
            out XmlNode certCheck, out XmlNode velocity, out XmlNode fascn, out XmlNode pam, out XmlNode uuid)
        {
            XmlDocument doc = null;
            root = app = certCheck = velocity = fascn = pam = uuid = null;
            CConfig.GetConfigData(eApp, ref doc, ref root, ref app, ref certCheck, ref velocity, ref fascn, file, ref pam, ref uuid);
            return doc;
        }

        // The way 008 calls it: config.xml beside CertConfig.dll, the caller's enum names.
        [Fact]
        public void ReadsEachSectionFromConfigBesideTheAssembly()
        {
            string file = Path.Combine(Path.GetDirectoryName(typeof(CConfig).Assembly.Location), CConfig.CONFIG_FILE);
            File.WriteAllText(file,
                "<?xml version=\"1.0\"?><config><nornetroListener>true</nornetroListener>" +
                "<nornetroListenerConfig><port value=\"2001\"/></nornetroListenerConfig>" +
                "<touchSecureListenerConfig><port>9010</port></touchSecureListenerConfig>" +
                "<certCheckConfig><certCheckApi>evsator</certCheckApi></certCheckConfig>" +
                "<velocityConfig><sqlServer>127.0.0.1</sqlServer></velocityConfig>" +
                "<fascnUdfConfig><fascnUdfs/></fascnUdfConfig><uuidUdfConfig><uuidUdfs/></uuidUdfConfig>" +
                "<pamConfig><pamEnrollment>false</pamEnrollment></pamConfig></config>");
            try
            {
                XmlDocument doc = Load(CConfig.enCertApplication.NORNETROListener, "", out XmlNode root, out XmlNode app,
                    out XmlNode certCheck, out XmlNode velocity, out XmlNode fascn, out XmlNode pam, out XmlNode uuid);

                Assert.Equal("config", root.Name);
                Assert.Equal("true", root.SelectSingleNode("nornetroListener").InnerText);
                Assert.Equal("2001", app.SelectSingleNode("port").Attributes["value"].Value);
                Assert.Equal("evsator", certCheck.InnerText);
                Assert.Equal("127.0.0.1", velocity.InnerText);
                Assert.NotNull(fascn.SelectSingleNode("fascnUdfs"));
                Assert.NotNull(uuid.SelectSingleNode("uuidUdfs"));
                Assert.Equal("false", pam.InnerText);

                XmlDocument doc2 = Load(CConfig.enCertApplication.TouchSecureListener, "", out _, out XmlNode app2,
                    out _, out _, out _, out _, out _);
                Assert.Equal("9010", app2.SelectSingleNode("port").InnerText);
                Assert.Single(doc2.DocumentElement.SelectNodes("touchSecureListenerConfig"));
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void MissingSectionsAreCreatedInMemoryOnly()
        {
            string file = WriteConfig("<config><braveVan>false</braveVan></config>");

            XmlDocument doc = Load(CConfig.enCertApplication.CertScheduler, file, out XmlNode root, out XmlNode app,
                out XmlNode certCheck, out XmlNode velocity, out XmlNode fascn, out XmlNode pam, out XmlNode uuid);

            Assert.Equal("certSchedulerConfig", app.Name);
            Assert.Same(root, app.ParentNode);
            Assert.Equal("certCheckConfig", certCheck.Name);
            Assert.Equal("velocityConfig", velocity.Name);
            Assert.Equal("fascnUdfConfig", fascn.Name);
            Assert.Equal("pamConfig", pam.Name);
            Assert.Equal("uuidUdfConfig", uuid.Name);
            Assert.Equal("false", root.SelectSingleNode("braveVan").InnerText);
            Assert.Equal("<config><braveVan>false</braveVan></config>", File.ReadAllText(file));
        }

        [Fact]
        public void UndefinedApplicationGetsNoAppSection()
        {
            string file = WriteConfig("<config/>");

            Load(CConfig.enCertApplication.appUNDEFINED, file, out XmlNode root, out XmlNode app,
                out XmlNode certCheck, out _, out _, out _, out _);

            Assert.Null(app);
            Assert.NotNull(certCheck);
            Assert.Equal(5, root.ChildNodes.Count);
        }

        [Theory]
        [InlineData("")]
        [InlineData("<config><unclosed></config>")]
        [InlineData("<settings><nornetroListener>true</nornetroListener></settings>")]
        public void EmptyMalformedOrForeignFileGivesAFreshConfigDocument(string xml)
        {
            string file = WriteConfig(xml);

            XmlDocument doc = Load(CConfig.enCertApplication.BraveVan, file, out XmlNode root, out XmlNode app,
                out _, out _, out _, out _, out _);

            Assert.Same(doc.DocumentElement, root);
            Assert.Equal("config", root.Name);
            Assert.Equal("braveVanConfig", app.Name);
            Assert.False(app.HasChildNodes);
            Assert.Null(root.SelectSingleNode("nornetroListener"));
        }
    }
}
