using System.Linq;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Reader.PCSC;
using Xunit;

namespace TorriBexSmartCard.Tests
{
    // This machine has no PC/SC service or reader, so these take the error paths.
    public class PCSCReaderTests
    {
        [Fact]
        public void NoPcscServiceGivesErrorsAndNoReaders()
        {
            string[] readers;
            Assert.Equal(PCSCReader.ScardError.SCARD_E_NO_SERVICE, PCSCReader.ListReaders(out readers));
            Assert.Empty(ReaderFactory.GetAvailableReaders());

            var reader = (PCSCReader)ReaderFactory.CreateReader("Some Reader 0");
            var error = Assert.Throws<PCSCException>(() => reader.Open());
            Assert.Equal(PCSCReader.ScardError.SCARD_E_NO_SERVICE, error.ErrorCode);
            Assert.False(reader.IsOpen);

            var notPowered = Assert.Throws<PCSCException>(() => reader.ExchangeAPDU(new byte[] { 0, 0xA4, 4, 0 }));
            Assert.Equal("Smart card handle not set.", notPowered.Message);
        }
    }
}
