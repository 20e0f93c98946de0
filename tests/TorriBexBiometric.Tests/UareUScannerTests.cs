using System;
using System.IO;
using System.Linq;
using System.Text;
using TorriBex.Biometric;
using TorriBex.Biometric.DigitalPersona;
using Xunit;

namespace TorriBexBiometric.Tests
{
    // The DPUruNet stand-in has a reader while $FINGERPRINT_SCANNER names a file, and a finger while that file holds a binary PGM.
    public class UareUScannerTests
    {
        [Fact]
        public void UareUScannerCapturesTheImageOnTheReader()
        {
            string file = Path.GetTempFileName();
            byte[] pixels = Enumerable.Range(0, 12 * 10).Select(i => (byte)(i * 2)).ToArray();
            File.WriteAllBytes(file, Encoding.ASCII.GetBytes("P5\n12 10\n255\n").Concat(pixels).ToArray());
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", file);
            var scanner = new UareUFingerprintScanner();
            try
            {
                scanner.Open();
                Assert.True(scanner.IsFingerPresent());
                byte[] raw;

                scanner.Capture(out raw, null, null);

                Assert.Equal(pixels, raw);
                Assert.Equal(new[] { 12, 10, 500 }, new[] { scanner.ScannerInfo.RawImageWidth, scanner.ScannerInfo.RawImageHeight, scanner.ScannerInfo.RawImageResolution });
                Assert.Equal(FingerprintScannerType.DigitalPersona_UareU, scanner.ScannerInfo.ScannerType);

                // With the finger lifted (no image in the file) the capture gives up at its timeout.
                File.Delete(file);
                Assert.False(scanner.IsFingerPresent());
                scanner.CaptureTimeout = 1;
                Assert.Throws<TimeoutException>(() => scanner.Capture(out raw, null, null));
            }
            finally
            {
                scanner.Close();
                File.Delete(file);
                Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", null);
            }
        }

        [Fact]
        public void UareUScannerWithoutReaderReportsOpenFailure()
        {
            var scanner = new UareUFingerprintScanner();

            var error = Assert.Throws<ScannerException>(() => scanner.Open());
            Assert.StartsWith("The fingerprint scanner could not be opened.", error.Message);
            Assert.False(scanner.IsOpen);
        }
    }
}
