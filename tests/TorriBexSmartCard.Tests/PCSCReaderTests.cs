using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using EvsatorCommonsSmartCards.Tests;
using TorriBex.SmartCard.Applet;
using TorriBex.SmartCard.Parser.FASCN;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Reader.PCSC;
using Xunit;

namespace TorriBexSmartCard.Tests
{
    // Through the PC/SC stand-in (stubs/PcscCard): one reader, "Stand-in Reader 0", whose card is the folder TestCard writes.
    public class PCSCReaderTests
    {
        const string ReaderName = "Stand-in Reader 0";

        [Fact]
        public void PivAppletReadsChuidCertificatesAndFascnThroughPcscReader()
        {
            var card = new TestCard();
            card.WritePiv();
            // The applet selects the PIV AID with its version bytes.
            card.Write("select_A000000308000010000100", new byte[] { 0x61, 0x03, 0x4F, 0x01, 0x00 });
            card.Insert();
            string[] readers;
            Assert.Equal(PCSCReader.ScardError.SCARD_S_SUCCESS, PCSCReader.ListReaders(out readers));
            Assert.Equal(new[] { ReaderName }, readers);
            using (var reader = (PCSCReader)ReaderFactory.CreateReader(ReaderFactory.GetAvailableReaders().Single()))
            {
                reader.Open();
                Assert.True(reader.CardPresent());
                Assert.Equal(TestCard.PivAtr, reader.PowerOnCard());
                var applet = new PivApplet();
                Assert.True(applet.Validate(reader));
                foreach (var container in new TorriBex.SmartCard.Container.IContainer[] { applet.CHUID, applet.CertPIVAuth })
                {
                    container.Selected = true;
                    container.Validate(reader);
                }
                // The applet's Validate found the optional card authentication certificate: the
                // card answers its GET DATA with the data ahead of the status word.
                applet.CertCardAuth.Selected = true;

                applet.Read(reader);

                Assert.Equal(TestCard.Guid, applet.CHUID.GUID);
                Assert.Equal(DateTime.Today.AddYears(2), applet.CHUID.Expiration);
                var fascn = FascnParser.Parse(applet.CHUID.FASCN);
                Assert.Equal(new[] { "4711", "1234", "567890", "0000123456" },
                             new[] { fascn.AgencyIdentifier, fascn.SystemCode, fascn.CredentialNumber, fascn.PersonIdentifier });
                Assert.Equal("CN=PIV Auth", new X509Certificate2(applet.CertPIVAuth.Certificate).Subject);
                Assert.Equal("CN=Card Auth", new X509Certificate2(applet.CertCardAuth.Certificate).Subject);
            }
        }

        [Fact]
        public void ReaderWithoutCardRefusesToPowerOn()
        {
            new TestCard();
            using (var reader = new PCSCReader(ReaderName))
            {
                var notPowered = Assert.Throws<PCSCException>(() => reader.ExchangeAPDU(new byte[] { 0, 0xA4, 4, 0 }));
                Assert.Equal("Smart card handle not set.", notPowered.Message);
                reader.Open();

                Assert.False(reader.CardPresent());
                var error = Assert.Throws<PCSCException>(() => reader.PowerOnCard());
                Assert.Equal(PCSCReader.ScardError.SCARD_E_NO_SMARTCARD, error.ErrorCode);
            }
        }
    }
}
