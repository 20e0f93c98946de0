/*
 * Platform for a PC. PlatformID is 0 when AppFramework.IsPacsService is set and 1 otherwise, and
 * MachineID and FingerprintScannerConfig throw InvalidOperationException. The verification
 * controller is chosen from the configured capture device.
 */
using System;
using System.Linq;

namespace Evsator.Application.Framework.Platforms
{
    class PC : BasePlatform
    {
        public override string Name { get { return "PC"; } }
        public override int PlatformID { get { return AppFramework.IsPacsService ? 0 : 1; } }
        public override string MachineID { get { throw new InvalidOperationException(); } }

        #region Constructors
        internal PC( IApplicationFramework framework)
            : base(framework) { }
        #endregion Constructors

        public override FingerprintScannerConfiguration FingerprintScannerConfig
        {
            get { throw new InvalidOperationException(); }
        }

        #region Interface Implementation
        /// <summary>
        /// Builds a new controller on every read. When the capture controller is configured, the
        /// device name is tested for four vendor substrings in order, case-sensitively, and the
        /// first match wins. Otherwise, or when nothing matches, the Evsator.Identity fallback
        /// controller is returned.
        /// </summary>
        public override IVerificationController VerificationController
        {
            get {
                if (Framework.CaptureController.IsConfigured)
                {
                    string deviceName = Framework.Configuration.CaptureDevice.Name;
                    if (deviceName.Contains("MorphoTrak"))
                        return new MorphoTrakVerificationController(Framework);
                    if (deviceName.Contains("SecuGen"))
                        return new SecuGenVerificationController(Framework);
                    if (deviceName.Contains("AuthenTec"))
                        return new AuthenTecVerificationController(Framework);
                    if (deviceName.Contains("Lumidigm"))
                        return new LumidigmVerificationController(Framework);
                }
                return new Evsator.Identity.IdentixNecVerificationController(Framework);
            }
        }
        #endregion Interface Implementation
    }
}
