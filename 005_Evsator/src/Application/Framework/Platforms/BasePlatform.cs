/*
 * Base for platform classes: it holds the framework passed to the constructor, raises DataReceived
 * through FireDataReceived, and gives empty default behavior for selection, initialization and
 * disposal. Subclasses must supply a name, a platform ID, a fingerprint scanner configuration and
 * a verification controller.
 */
using System;
using System.Runtime.InteropServices;

namespace Evsator.Application.Framework.Platforms
{
    public abstract class BasePlatform : IInternalPlatform
    {
        #region Members
        private readonly IApplicationFramework _framework;
        #endregion Members
        public event EventHandler<DataEventArgs> DataReceived;
        public abstract string Name { get; }
        public virtual void SelectSmartCard() { }
        public virtual void SelectFingerprint() { }
        public abstract int PlatformID{ get; }
        public virtual void Dispose() { }
        [DllImport("coredll.dll")]
        static private extern int GetDeviceUniqueID([In] byte[] appdata, int cbApplictionData, int dwDeviceIDVersion, [Out] byte[] deviceIDOuput, ref uint pcbDeviceIDOutput);
        /// <summary>
        /// Asks the Windows CE GetDeviceUniqueID call for a 20-byte device ID and formats each byte
        /// as two uppercase hex digits, so the result is always 40 characters. For example, bytes
        /// 0x0A and 0xFF become "0AFF".
        /// </summary>
        public virtual string MachineID
        {
            get
            {
                // The ASCII bytes of "evsator" are the application data, so every caller on a
                // device gets the same ID.
                byte[] lAppData = new byte["evsator".Length];
                for (int i = 0; i < lAppData.Length; i++)
                    lAppData[i] = (byte)"evsator"[i];
                byte[] lOutput = new byte[20];
                uint lOutputSize = (uint)lOutput.Length;
                GetDeviceUniqueID(lAppData, lAppData.Length, 1, lOutput, ref lOutputSize);
                string lAnswer = "";
                for (int iWalker = 0; iWalker < lOutput.Length; iWalker++)
                    lAnswer += lOutput[iWalker].ToString("X2");
                return lAnswer;
            }
        }

        public abstract FingerprintScannerConfiguration FingerprintScannerConfig { get; }

        public virtual void Initialize() { }

        public abstract IVerificationController VerificationController { get; }

        /// <summary>
        /// With no subscribers the event field is null, so the check turns the call into a no-op.
        /// </summary>
        protected void FireDataReceived(string data)
        {
            if (DataReceived != null) DataReceived(this, new DataEventArgs(data));
        }

        /// <summary>
        /// Subclasses reach the framework through this property; it is fixed at construction.
        /// </summary>
        protected IApplicationFramework Framework { get { return _framework; } }
        protected BasePlatform(IApplicationFramework framework)
        {
            _framework = framework;
        }
    }
}
