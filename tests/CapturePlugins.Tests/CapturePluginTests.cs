using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.PivCheck.Fingerprints;
using Xunit;

namespace CapturePlugins.Tests
{
    /// <summary>
    /// Each plug-in is loaded by file name as 005 loads it; the stand-in scanners read the finger
    /// from the file $FINGERPRINT_SCANNER names (no variable: no scanner).
    /// </summary>
    public class CapturePluginTests : IDisposable
    {
        private const int W = 256, H = 360;
        private static readonly FingerTypes[] Fingers = { FingerTypes.RightIndexFinger };
        private readonly string finger = Path.Combine(Path.GetTempPath(), "finger-" + Guid.NewGuid() + ".pgm");

        public CapturePluginTests()
        {
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", finger);
        }

        public void Dispose()
        {
            File.Delete(finger);
        }

        /// <summary>A synthetic finger: dark ridges, 5 pixels wide, at places drawn from the seed.</summary>
        private byte[] PlaceFinger(int seed, int W = W, int H = H)
        {
            var random = new Random(seed);
            var pixels = Enumerable.Repeat((byte)230, W * H).ToArray();
            for (int r = 0; r < 14; r++)
            {
                int x0 = random.Next(30, W - 30), y0 = random.Next(30, H - 30);
                double angle = random.NextDouble() * Math.PI;
                for (int t = -20; t <= 20; t++)
                    for (int dx = -2; dx <= 2; dx++)
                        for (int dy = -2; dy <= 2; dy++)
                            pixels[(int)(y0 + t * Math.Sin(angle) + dy) * W + (int)(x0 + t * Math.Cos(angle) + dx)] = 20;
            }
            File.WriteAllBytes(finger, Encoding.ASCII.GetBytes("P5\n" + W + " " + H + "\n255\n").Concat(pixels).ToArray());
            return pixels;
        }

        /// <summary>The SecuGen FDU04 gives 258x336 images, the other scanners 256x360.</summary>
        private static int Width(string plugin) => plugin[0] == 'S' ? 258 : W;

        private static int Height(string plugin) => plugin[0] == 'S' ? 336 : H;

        private static IFingerprintScannerDevice Load(string plugin)
        {
            return DynamicLoader.Load<IFingerprintScannerDevice>(plugin);
        }

        private static Exception Error(Action action)
        {
            return Record.Exception(action) ?? new Exception("none");
        }

        [Theory]
        [InlineData("AuthenTec Capture Plugin.dll")]
        [InlineData("Identix Capture Plugin.dll")]
        [InlineData("MorphoTrak Capture Plugin.dll")]
        [InlineData("SecuGen Capture Plugin.dll")]
        public void SilentAcquireReturnsWhatTheScannerMadeOfTheFinger(string plugin)
        {
            var device = Load(plugin);
            var pixels = PlaceFinger(1, Width(plugin), Height(plugin));
            var first = device.Acquire(Fingers, false);
            Assert.Equal(first, device.Acquire(Fingers, false));
            PlaceFinger(2, Width(plugin), Height(plugin));
            Assert.NotEqual(first, device.Acquire(Fingers, false));
            switch (plugin[0])
            {
                case 'A': // an ABS BIR: its length, then the ANSI 378 record of the finger's minutiae
                    Assert.Equal(first.Length, BitConverter.ToInt32(first, 0));
                    Assert.Equal("FMR", Encoding.ASCII.GetString(first, 16, 3));
                    break;
                case 'M':
                    Assert.Equal("FMR", Encoding.ASCII.GetString(first, 0, 3));
                    break;
                case 'S': // the raw image
                    Assert.Equal(pixels, first);
                    break;
                case 'I': // the image as BMP
                    using (var bmp = new Bitmap(new MemoryStream(first)))
                        Assert.Equal(pixels, Enumerable.Range(0, W * H).Select(i => bmp.GetPixel(i % W, i / W).R).ToArray());
                    break;
            }
        }

        [Fact]
        public void UpekAcquireStopsAtTheRefusedAlgorithmKey()
        {
            PlaceFinger(1);
            Assert.StartsWith("Failed to STAuthentify UPEK fingerprint sensor.", Error(() => Load("UPEK Capture Plugin.dll").Acquire(Fingers, false)).Message);
            Assert.StartsWith("Failed to STAuthentify UPEK fingerprint sensor.", Error(() => Load("UPEK Capture Plugin.dll").Acquire(Fingers, true)).Message);
        }

        [Theory]
        [InlineData("AuthenTec Capture Plugin.dll", "Error calling ABSOpen: NO_SUCH_DEVICE")]
        [InlineData("Identix Capture Plugin.dll", "The Identix frame grabber could not be initialized.")]
        [InlineData("MorphoTrak Capture Plugin.dll", "Error capturing fingerprint: Error connecting to device")]
        [InlineData("SecuGen Capture Plugin.dll", "Could not open device: ERROR_DEVICE_NOT_FOUND")]
        [InlineData("UPEK Capture Plugin.dll", "Failed to initialize UPEK fingerprint sensor.\nReturn code: -3 ")]
        public void WithoutAScannerEachPluginReportsItsError(string plugin, string error)
        {
            Environment.SetEnvironmentVariable("FINGERPRINT_SCANNER", null);
            Assert.StartsWith(error, Error(() => Load(plugin).Acquire(Fingers, false)).Message);
        }

        [Fact]
        public void WithoutItsSdkTheIdentixPluginSaysSo()
        {
            // a copy of the program's folder without the itf32 stand-in
            var dir = Path.Combine(Path.GetTempPath(), "nosdk-" + Guid.NewGuid());
            Directory.CreateDirectory(dir);
            foreach (var file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(f => !f.EndsWith("libitf32.so")))
                File.Copy(file, Path.Combine(dir, Path.GetFileName(file)));
            var domain = AppDomain.CreateDomain("nosdk", null, new AppDomainSetup { ApplicationBase = dir });
            try
            {
                var runner = (Runner)domain.CreateInstanceFromAndUnwrap(Path.Combine(dir, "CapturePlugins.Tests.dll"), typeof(Runner).FullName);
                Assert.Equal("CaptureFailedException: The Identix DFR-500 SDK for Fingerprint Capture could not be found.", runner.SilentAcquireError("Identix Capture Plugin.dll").Split(new[] { "  " }, StringSplitOptions.None)[0]);
            }
            finally
            {
                AppDomain.Unload(domain);
                Directory.Delete(dir, true);
            }
        }

        public class Runner : MarshalByRefObject
        {
            public string SilentAcquireError(string plugin)
            {
                var e = Error(() => Load(plugin).Acquire(Fingers, false));
                return e.GetType().Name + ": " + e.Message;
            }
        }

        [Theory]
        [InlineData("AuthenTec Capture Plugin.dll")]
        [InlineData("MorphoTrak Capture Plugin.dll")]
        public void StopFromAnotherThreadCancelsTheCaptureThatWaitsForAFinger(string plugin)
        {
            var device = Load(plugin);
            var stop = new Thread(() => { Thread.Sleep(500); device.Stop(); });
            stop.Start();
            var e = Record.Exception(() => Assert.Null(device.Acquire(Fingers, false)));
            stop.Join();
            // AuthenTec records the cancel; MorphoTrak's capture ends with the cancel code and no template
            if (plugin[0] == 'A')
                Assert.IsType<CaptureCancelledException>(e);
            else
                Assert.Null(e);
        }

        /// <summary>
        /// Runs Acquire with its dialog; each tick of a timer on the dialog's thread tries the next
        /// step until it reports done.
        /// </summary>
        private static Exception AcquireWithForm(IFingerprintScannerDevice device, List<Image> previews, params Func<FingerprintCaptureForm, bool>[] steps)
        {
            int step = 0;
            var started = DateTime.Now;
            using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    var form = System.Windows.Forms.Application.OpenForms.OfType<FingerprintCaptureForm>().FirstOrDefault();
                    if (form == null || !form.Visible)
                        return;
                    if (form.Picture.Image != null && !previews.Contains(form.Picture.Image))
                        previews.Add(form.Picture.Image);
                    if (step < steps.Length && steps[step](form))
                        step++;
                    if ((DateTime.Now - started).TotalSeconds > 20)
                        form.Close();
                };
                timer.Start();
                return Record.Exception(() => device.Acquire(Fingers, true));
            }
        }

        private static Func<FingerprintCaptureForm, bool> Click(Func<FingerprintCaptureForm, Button> button, Func<FingerprintCaptureForm, bool> when = null)
        {
            return form =>
            {
                if (!button(form).Enabled || (when != null && !when(form)))
                    return false;
                button(form).PerformClick();
                return true;
            };
        }

        [Theory]
        [InlineData("AuthenTec Capture Plugin.dll")]
        [InlineData("MorphoTrak Capture Plugin.dll")]
        public void TheFormShowsTheFingerRedoCapturesAgainAndCloseCancelsTheWaitingCapture(string plugin)
        {
            var previews = new List<Image>();
            PlaceFinger(1);
            var error = AcquireWithForm(Load(plugin), previews,
                Click(f => f.RedoButton, f => previews.Count == 1),
                Click(f => f.RedoButton, f => previews.Count == 2 && f.OkButton.Enabled && Lift()),
                Click(f => f.CloseButton, f => !f.RedoButton.Enabled));
            Assert.Equal(2, previews.Count);
            // AuthenTec records the cancel; MorphoTrak returns the template of the last capture
            if (plugin[0] == 'A')
                Assert.IsType<CaptureCancelledException>(error);
            else
                Assert.Null(error);
        }

        [Fact]
        public void AuthenTecSilentAcquireAfterTheFormReturnsTheFinger()
        {
            var device = Load("AuthenTec Capture Plugin.dll");
            PlaceFinger(1);
            Assert.Null(AcquireWithForm(device, new List<Image>(), Click(f => f.OkButton)));
            PlaceFinger(2);
            Assert.NotNull(device.Acquire(Fingers, false));
        }

        private bool Lift()
        {
            File.Delete(finger);
            return true;
        }

        [Fact]
        public void IdentixFormCapturesTheLivePreviewRedoRestartsItAndCloseCancels()
        {
            var previews = new List<Image>();
            PlaceFinger(1);
            var error = AcquireWithForm(Load("Identix Capture Plugin.dll"), previews,
                Click(f => f.CaptureButton, f => previews.Count >= 1),
                Click(f => f.RedoButton),
                Click(f => f.CloseButton, f => previews.Count >= 3));
            Assert.IsType<CaptureCancelledException>(error);
        }

        [Fact]
        public void SecuGenFormShowsThePreviewAndCloseCancels()
        {
            var previews = new List<Image>();
            PlaceFinger(1, 258, 336);
            var error = AcquireWithForm(Load("SecuGen Capture Plugin.dll"), previews,
                Click(f => f.CloseButton, f => previews.Count >= 1));
            Assert.IsType<CaptureCancelledException>(error);
            Assert.False(previews[0].Size.IsEmpty);
        }

        /// <summary>
        /// The card's record of a finger: MorphoTrak's template is one; AuthenTec's BIR holds one
        /// after its 16-byte header; SecuGen's image becomes one through the SDK.
        /// </summary>
        private static byte[] Enrol(string plugin, byte[] capture)
        {
            switch (plugin[0])
            {
                case 'A':
                    return capture.Skip(16).ToArray();
                case 'S':
                    var sdk = new SecuGen.FDxSDKPro.Windows.SGFingerPrintManager();
                    sdk.InitEx(258, 336, 500);
                    sdk.SetTemplateFormat(SecuGen.FDxSDKPro.Windows.SGFPMTemplateFormat.ANSI378);
                    var record = new byte[2000];
                    Assert.Equal(0, sdk.CreateTemplate(capture, record));
                    return record;
                default:
                    return capture;
            }
        }

        [Theory]
        [InlineData("MorphoTrak Capture Plugin.dll", "MorphoTrakVerificationController")]
        [InlineData("AuthenTec Capture Plugin.dll", "AuthenTecVerificationController")]
        [InlineData("SecuGen Capture Plugin.dll", "SecuGenVerificationController")]
        public void TheScannersMatcherAcceptsTheSameFingerAndRefusesAnother(string plugin, string matcher)
        {
            var device = Load(plugin);
            PlaceFinger(1, Width(plugin), Height(plugin));
            var enrolled = Enrol(plugin, device.Acquire(Fingers, false));
            PlaceFinger(2, Width(plugin), Height(plugin));
            var other = Enrol(plugin, device.Acquire(Fingers, false));
            PlaceFinger(1, Width(plugin), Height(plugin));
            var probe = device.Acquire(Fingers, false);

            // 005's controller for this scanner (PC.VerificationController), as its platform creates it
            var type = typeof(DynamicLoader).Assembly.GetType("Evsator.Application.Framework." + matcher);
            var controller = Activator.CreateInstance(type, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public, null, new object[] { null }, null);
            var match = type.GetMethod("PerformAuthentication", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
            int threshold = (int)type.GetProperty("DefaultThreshold").GetValue(controller);
            float same = (float)match.Invoke(controller, new object[] { new List<byte[]> { enrolled }, probe });
            float another = (float)match.Invoke(controller, new object[] { new List<byte[]> { other }, probe });
            Assert.True(same >= threshold && another < threshold, same + " / " + another + " against " + threshold);
        }
    }
}
