namespace Evsator.Application.Framework
{
    /// <summary>
    /// Captures fingerprints through the capture plug-in the configuration names.
    /// </summary>
    internal class CaptureController : ICaptureController
    {
        private readonly IApplicationFramework _framework;

        public CaptureController(IApplicationFramework framework)
        {
            _framework = framework;
        }

        private IFingerprintScannerDevice Device
        {
            get { return _framework.Configuration.CaptureDevice; }
        }

        public bool IsConfigured
        {
            get { return Device != null; }
        }

        public byte[] Acquire(FingerTypes[] fingerTypes, bool showUI)
        {
            if (Device == null)
                throw new System.InvalidOperationException("No fingerprint capture device is configured.");
            return Device.Acquire(fingerTypes, showUI);
        }

        public void Stop()
        {
            if (Device != null)
                Device.Stop();
        }
    }
}
