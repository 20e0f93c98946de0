using System;

namespace Evsator.Application.Framework
{
    public interface IFingerprintScannerDevice : IDisposable
    {
        /// <summary>
        /// The user-friendly name (supplied by driver) of this device.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Acquires a fingerprint within given time.
        /// </summary>
        byte[] Acquire(FingerTypes[] fingerTypes, bool showUI);

        /// <summary>
        /// Stops all operations until Acquire() is called again.
        /// </summary>
        void Stop();
    }
}
