/*
 * Turns the numeric return codes of the sensor library calls into readable messages. A static
 * constructor fills a private dictionary once from the constants declared here. GetErrorMessage
 * then looks a code up and returns "Unknown" for any code missing from the table. Only the success
 * code is visible outside the class, so callers can test for success while every other code
 * reaches them only as text.
 */
using System;
using System.Collections.Generic;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    /// <summary>
    /// Static class facility for handling UPEK Error Messages.
    /// </summary>
    public static class UPEKError
    {
        /// <summary>
        /// The only constant visible outside this class (internal, so within the assembly); the
        /// capture device compares each native call's return value against it and treats any other
        /// value as failure.
        /// </summary>
        internal const int STERR_OK                     = 0;

        /// <summary>
        /// Failure codes are negative and not contiguous; gaps such as -7 to -10 have no entry and
        /// so map to "Unknown".
        /// </summary>
        private const int STERR_NOTAUTHORIZED           = -1;
        private const int STERR_ERROR                   = -2;
        private const int STERR_NODEVICE                = -3;
        private const int STERR_DEVICEINUSE             = -4;
        private const int STERR_BADPARAMETER            = -5;
        private const int STERR_NOT_SUPPORTED           = -6;
        private const int STERR_BAD_STATE               = -11;
        private const int STERR_NO_LATENT_INFO          = -12;
        private const int STERR_BUFFER_TOO_SMALL        = -20;
        private const int STERR_FIRMWAREREV             = -21;
        private const int STERR_SENSOR_VERSION          = -22;
        private const int STERR_BAD_DEVICE              = -23;
        private const int STERR_NO_FINGER               = -25;
        private const int STERR_BAD_QUALITY_FINGER      = -26;
        private const int STERR_FAINT_FINGER            = -27;
        private const int STERR_LATENT_FINGERPRINT      = -28;
        private const int STERR_SENSOR_COMMUNICATION    = -29;
        private const int STERR_INVALID_LICENSE         = -38;
        private const int STERR_SENSOR_IS_DIRTY         = -39;
        private const int STERR_SENSOR_NOT_CALIBRATED   = -81;
        private const int STERR_BAD_GRADIENT_DATA       = -82;
        private const int STERR_BEZEL_NOT_CONNECTED     = -83;
        private const int STERR_GENERAL_ERROR           = -100;

        /// <summary>
        /// Keyed by return code; written only in the static constructor and only read afterwards.
        /// </summary>
        private static readonly Dictionary<int, string> errorCodes;

        /// <summary>
        /// Runs once before the class is first used, so GetErrorMessage always finds the table
        /// filled.
        /// </summary>
        static UPEKError()
        {
            errorCodes = new Dictionary<int, string>();
            // Zero has an entry, so passing the success code yields "OK status" rather than
            // "Unknown".
            errorCodes[STERR_OK]                        = "OK status";
            errorCodes[STERR_NOTAUTHORIZED]             = "Sensor has not been authentified";
            errorCodes[STERR_ERROR]                     = "Standard error";
            errorCodes[STERR_NODEVICE]                  = "Sensor has not been initialized";
            errorCodes[STERR_DEVICEINUSE]               = "Another device is currently in use";
            errorCodes[STERR_BADPARAMETER]              = "Bad input parameter";
            errorCodes[STERR_NOT_SUPPORTED]             = "Action is not supported";
            errorCodes[STERR_BAD_STATE]                 = "Chip in bad state";
            errorCodes[STERR_NO_LATENT_INFO]            = "No latent was info found";
            errorCodes[STERR_BUFFER_TOO_SMALL]          = "Buffer is too small";
            errorCodes[STERR_FIRMWAREREV]               = "NVM format not valid (not supported by firmware)";
            errorCodes[STERR_SENSOR_VERSION]            = "Version number read from the sensor is not valid";
            errorCodes[STERR_BAD_DEVICE]                = "No device has been defined/open";
            errorCodes[STERR_NO_FINGER]                 = "No finger detected on sensor";
            errorCodes[STERR_BAD_QUALITY_FINGER]        = "Bad quality finger detected on sensor";
            errorCodes[STERR_FAINT_FINGER]              = "Faint finger detected on sensor";
            errorCodes[STERR_LATENT_FINGERPRINT]        = "Latent finger detected on sensor";
            errorCodes[STERR_SENSOR_COMMUNICATION]      = "Error communicating with sensor";
            errorCodes[STERR_INVALID_LICENSE]           = "Invalid license";
            errorCodes[STERR_SENSOR_IS_DIRTY]           = "Sensor is dirty";
            errorCodes[STERR_SENSOR_NOT_CALIBRATED]     = "Sensor needs to be calibrated";
            errorCodes[STERR_BAD_GRADIENT_DATA]         = "Bad EIM gradient data detected (either missing or corrupt)";
            errorCodes[STERR_BEZEL_NOT_CONNECTED]       = "Bezel not connected";
            errorCodes[STERR_GENERAL_ERROR]             = "General error";
        }

        /// <summary>
        /// The capture device calls this to put text after the numeric code in its log lines and
        /// exception messages; for example, -25 gives "No finger detected on sensor".
        /// </summary>
        public static string GetErrorMessage(int errorCode)
        {
            // An unlisted code, positive or negative, returns "Unknown" here instead of the
            // dictionary indexer throwing KeyNotFoundException.
            if (!errorCodes.ContainsKey(errorCode))
                return "Unknown";
            return errorCodes[errorCode];
        }
    }
}
