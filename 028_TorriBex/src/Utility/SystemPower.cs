using System.Runtime.InteropServices;

namespace TorriBex.Utility
{
    /// <summary>
    /// This calls and manages the sleep/wake and power behavior of the device.
    /// </summary>
    public sealed class SystemPower
    {
        /// <summary>
        /// The device is working normally.
        /// </summary>
        public const int POWER_STATE_ON = 0x00010000;

        /// <summary>
        /// The device is off. In this state the device is not receiving power. 
        /// To wake the device, the user must press the reset button.
        /// </summary>
        public const int POWER_STATE_OFF = 0x00020000;

        /// <summary>
        /// The device is sleeping. In this state the device is not receiving power. 
        /// To wake the device, the user must press any button.
        /// </summary>
        public const int POWER_STATE_SUSPEND = 0x00200000;

        /// <summary>
        /// Sets the device to a new power state, overriding any existing power state requests.
        /// </summary>
        public const int POWER_FORCE = 0x00001000;

        /// <summary>
        /// For devices that support instant on, this state indicates the device will be in suspend mode. 
        /// Pressing a button will put the device back to the on state.
        /// For devices that do not support instant on, this state indicates the reset status where 
        /// the powerstate will be turned on after the reset.
        /// </summary>
        public const int POWER_STATE_RESET = 0x00800000;

        /// <summary>
        /// CE only (coredll). psState names a power state, or is null when StateFlags carries one
        /// of the POWER_STATE_ flags, optionally combined with POWER_FORCE.
        /// </summary>
        [DllImport("coredll.dll", SetLastError = true)]
        public static extern int SetSystemPowerState(string psState, int StateFlags, int Options);
    } 
}
