using System.IO;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// Tells which reader device the code runs on
    /// </summary>
    public static class PlatformDetection
    {
        /// <summary>
        /// The MI3 device is the one that carries the camera library of its fingerprint sensor
        /// (CameraMgt.dll) in \Windows.
        /// </summary>
        public static bool IsMI3()
        {
            return File.Exists(@"\Windows\CameraMgt.dll");
        }
    }
}
