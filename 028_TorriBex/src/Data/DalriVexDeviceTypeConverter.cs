using System;
using System.Linq;
using TorriBex.Biometric;
using TorriBex.Biometric.Device;

namespace TorriBex.Data
{
    /// <summary>
    /// Helpers for determining DalriVex Device Types and their characteristics
    /// </summary>
    public static class DalriVexDeviceTypeConverter
    {
        /// <summary>
        /// Gets the device type from hardware identifier.
        /// </summary>
        /// <param name="deviceHardwareID">The device hardware ID.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentException">Device ID is in an invalid format.;deviceHardwareId;</exception>
        static public DalriVexDeviceType GetDalriVexDeviceTypeFromHardwareID(string deviceHardwareID)
        {

            if (deviceHardwareID == null) 
                throw new ArgumentNullException("deviceHardwareID");

            string[] deviceIdParts = null;

            try
            {
                // Split never returns null, so only the part count check matters here.
                deviceIdParts = deviceHardwareID.Split('.');

                ///////////////////
                // FORMAT CHECKING
                ///////////////////

                if ( (deviceIdParts == null) || (deviceIdParts.Count() != 4) )
                {
                    throw new ArgumentException(Properties.Resource.ExceptionInvalidDeviceHardwareIDFormat, 
                        "deviceHardwareID");
                }
            }
            catch
            {
                // The ArgumentException from inside the try also lands in this catch and is thrown
                // again with the same message.
                throw new ArgumentException(Properties.Resource.ExceptionInvalidDeviceHardwareIDFormat, 
                    "deviceHardwareID");
            }

            // The first part is converted outside the try, so a non-numeric part throws
            // FormatException, not ArgumentException; any number is cast even if no matching enum
            // member exists.
            return (DalriVexDeviceType)Convert.ToInt32(deviceIdParts[0]);
        }

        /// <summary>
        /// Determines whether this instance is an indoor device.
        /// </summary>
        /// <param name="deviceType">Type of the device.</param>
        /// <returns></returns>
        static public bool IsIndoorDevice(DalriVexDeviceType deviceType)
        {
            // Every indoor type is either a touch model or a headless model; types not listed,
            // including unknown values, count as not indoor.
            switch (deviceType)
            {
                case DalriVexDeviceType.DalriVexTouch:
                case DalriVexDeviceType.DalriVexTouch_AM:
                case DalriVexDeviceType.DalriVexTouchGov:
                case DalriVexDeviceType.DalriVexTouchGov_AM:
                case DalriVexDeviceType.DalriVexSmart:
                case DalriVexDeviceType.DalriVexSmart_AM:
                case DalriVexDeviceType.DalriVexSmartGov:
                case DalriVexDeviceType.DalriVexSmartGov_AM:
                case DalriVexDeviceType.DalriVexPass:
                case DalriVexDeviceType.DalriVexPass_AM:
                case DalriVexDeviceType.DalriVexPassGov:
                case DalriVexDeviceType.DalriVexPassGov_AM:
                    return true;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Determines whether this instance is a touch device.
        /// </summary>
        /// <param name="deviceType">Type of the device.</param>
        /// <returns></returns>
        static public bool IsTouchDevice(DalriVexDeviceType deviceType)
        {
            switch (deviceType)
            {
                case DalriVexDeviceType.DalriVexTouch:
                case DalriVexDeviceType.DalriVexTouch_AM:
                case DalriVexDeviceType.DalriVexTouchGov:
                case DalriVexDeviceType.DalriVexTouchGov_AM:
                    return true;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Determines whether this instance is a headless device.
        /// </summary>
        /// <param name="deviceType">Type of the device.</param>
        /// <returns>
        ///   <c>true</c> if the specified device type is headless; otherwise, <c>false</c>.
        /// </returns>
        static public bool IsHeadlessDevice(DalriVexDeviceType deviceType)
        {
            switch (deviceType)
            {
                case DalriVexDeviceType.DalriVexPass:
                case DalriVexDeviceType.DalriVexPass_AM:
                case DalriVexDeviceType.DalriVexPassGov:
                case DalriVexDeviceType.DalriVexPassGov_AM:
                    return true;

                default:
                    return false;
            }
        }

    }
}
