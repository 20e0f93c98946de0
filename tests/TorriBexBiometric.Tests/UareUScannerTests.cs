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
        // A finger: 40x36 grey ridges at the given angle.
        static byte[] Ridges(double angle)
        {
            return Enumerable.Range(0, 40 * 36).Select(i => (byte)(128 + 100 * Math.Sin((i % 40 * Math.Cos(angle) + i / 40 * Math.Sin(angle)) * 2 * Math.PI / 7))).ToArray();
        }

        static void PutFinger(string file, byte[] pixels)
        {
            File.WriteAllBytes(file, Encoding.ASCII.GetBytes("P5\n40 36\n255\n").Concat(pixels).ToArray());
        }

        [Fact]
        public void UareUScannerCapturesEachNewImageOnTheReader()
        {
            string file = Path.GetTempFileName();
            byte[] first = Ridges(0.3), second = Ridges(1.6);
            PutFinger(file, first);
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", file);
            var scanner = new UareUFingerprintScanner();
            try
            {
                scanner.Open();
                Assert.True(scanner.IsFingerPresent());
                byte[] raw;

                scanner.Capture(out raw, null, null);

                Assert.Equal(first, raw);
                Assert.Equal(new[] { 40, 36, 500 }, new[] { scanner.ScannerInfo.RawImageWidth, scanner.ScannerInfo.RawImageHeight, scanner.ScannerInfo.RawImageResolution });
                Assert.Equal(FingerprintScannerType.DigitalPersona_UareU, scanner.ScannerInfo.ScannerType);

                // Another finger on the same scanner: its image is compared with the last one (PACSBio's check2Images) and taken.
                PutFinger(file, second);
                scanner.Capture(out raw, null, null);
                Assert.Equal(second, raw);

                // While that image still lies on the reader the capture keeps scanning until its timeout.
                scanner.CaptureTimeout = 1;
                Assert.Throws<TimeoutException>(() => scanner.Capture(out raw, null, null));

                // With the finger lifted (no image in the file) the capture gives up at its timeout too.
                File.Delete(file);
                Assert.False(scanner.IsFingerPresent());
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
