/*
 * Turns the native fingerprint library's numeric result codes into readable messages for exception
 * text. The static constructor fills the table once, and after that GetErrorMessage only reads it,
 * falling back to a fixed string for codes the table lacks.
 */
using System.Collections.Generic;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    public static class MorphoTrakErrors
    {
        /// <summary>
        /// Keys run from 0 down to -61 with no gaps; some codes share a message, for example -8 and
        /// -55.
        /// </summary>
        private static readonly Dictionary<int, string> errors;

        static MorphoTrakErrors()
        {
            errors = new Dictionary<int, string>();
            // Indexer assignment rather than Add, so a repeated key would overwrite its message
            // instead of throwing.
            errors[0] = "No Error";
            errors[-1] = "Internal error";
            errors[-2] = "Protocol error";
            errors[-3] = "Error connecting to device";
            errors[-4] = "Error closing communication port";
            errors[-5] = "Invalid parameter";
            errors[-6] = "Not enougoh memory";
            errors[-7] = "Not enough memory on device";
            errors[-8] = "Authentication or identification failed";
            errors[-9] = "Device returned an unknown status error";
            errors[-10] = "Database is full";
            errors[-11] = "Database is empty";
            errors[-12] = "User has already been enrolled";
            errors[-13] = "The specified base does not exist";
            errors[-14] = "The specified based already exists";
            errors[-15] = "No associated database";
            errors[-16] = "No associated device";
            errors[-17] = "Template is not valid";
            errors[-18] = "Command not yet implemented";
            errors[-19] = "Timeout";
            errors[-20] = "No registered template";
            errors[-21] = "Field not found";
            errors[-22] = "Corrupted class";
            errors[-23] = "Too many templates";
            errors[-24] = "Too many fields";
            errors[-25] = "Templates with different formats are mixed";
            // This is the code PerformCapture ignores after CancelCapture, returning a null
            // template instead of throwing.
            errors[-26] = "Command aborted";
            errors[-27] = "Invalid PK format";
            errors[-28] = "User gave the same finger twice";
            errors[-29] = "Additional fields is more than 128";
            errors[-30] = "Invalid user ID";
            errors[-31] = "Invalid user data";
            errors[-32] = "Additional field name length is more than 128";
            errors[-33] = "User not found";
            errors[-34] = "Serial COM has not been opened";
            errors[-35] = "Element is already present in the list";
            errors[-36] = "Query not initialized";
            errors[-37] = "User callback error";
            errors[-38] = "Bad compression";
            errors[-39] = "Security error";
            errors[-40] = "Unknown certificate";
            errors[-41] = "Invalid class";
            errors[-42] = "USB device name unknown";
            errors[-43] = "Invalid certificate";
            errors[-44] = "Mismatched certificate identity";
            errors[-45] = "Invalid certificate identity";
            errors[-46] = "False finger detected";
            errors[-47] = "Finger or scanner is too moist";
            errors[-48] = "MorphoSmart Service Provider USB Server is stopped or not installed";
            errors[-49] = "No parameter has been initialized";
            errors[-50] = "PIN needed";
            errors[-51] = "User is not allowed to be reenrolled";
            errors[-52] = "Enrollment failed";
            errors[-53] = "Identification failed";
            errors[-54] = "No more OTP available";
            errors[-55] = "Authentication or identification failed";
            errors[-56] = "Enrollment needed before generating OTP";
            errors[-57] = "The device is locked";
            errors[-58] = "The device is not locked";
            errors[-59] = "ILV_OTP_GENERATE locked";
            errors[-60] = "ILV_OTP_SET_PARAMETERS locked";
            errors[-61] = "ILV_OTP_ENROLL_USER locked";
        }

        /// <summary>
        /// Always returns a string: for example, -19 gives "Timeout", while -62 or any positive
        /// code gives "Unknown".
        /// </summary>
        public static string GetErrorMessage(int error)
        {
            if (!errors.ContainsKey(error))
                return "Unknown";

            return errors[error];
        }
    }
}
