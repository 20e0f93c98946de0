/*
 * One-byte status codes returned by a DESFire card. A member without an explicit value takes the
 * previous member's value plus one.
 */
#region Using Directives


#endregion

namespace Evsator.Commons.SmartCards {
    public enum DesFireRetcodes: byte {
        OPERATION_OK = 0x00,
        NO_CHANGES = 0x0C,
        OUT_OF_EEPROM_ERROR = 0x0E,
        ILLEGAL_COMMAND_CODE = 0x1C,
        INTEGRITY_ERROR = 0x1E,
        NO_SUCH_KEY = 0x40,
        LENGTH_ERROR = 0x7E,
        PERMISSION_DENIED = 0x9D,
        /// <summary>
        /// Implicitly 0x9E. Likewise, APPLICATION_INTEGRITY_ERROR is 0xA1, ADDITIONAL_FRAME is
        /// 0xAF, COUNT_ERROR is 0xCE and FILE_INTEGRITY_ERROR is 0xF1.
        /// </summary>
        PARAMETER_ERROR,
        APPLICATION_NOT_FOUND = 0xA0,
        APPLICATION_INTEGRITY_ERROR,
        AUTHENTICATION_ERROR = 0xAE,
        ADDITIONAL_FRAME,
        BOUNDARY_ERROR = 0xBE,
        PICC_INTEGRITY_ERROR = 0xC1,
        COMMAND_ABORTED = 0xCA,
        PICC_DISABLED_ERROR = 0xCD,
        COUNT_ERROR,
        DUPLICATE_ERROR = 0xDE,
        EEPROM_ERROR = 0xEE,
        FILE_NOT_FOUND = 0xF0,
        FILE_INTEGRITY_ERROR,
        UNKNOWN = 0xFF
    }

}
