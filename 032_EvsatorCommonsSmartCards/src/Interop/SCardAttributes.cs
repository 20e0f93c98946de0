/*
 * Lists reader and card attribute identifiers as uint values named after the PC/SC smart-card API
 * constants. The upper 16 bits group related entries: 0x0001 for the vendor fields, 0x0003 for
 * protocol and clock capabilities, 0x0008 for current connection settings and 0x0009 for card
 * presence and ATR data. The enum is internal, so only code in this assembly can use it.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardAttributes : uint
    {
        /// <summary>
        /// The low 16 bits number entries within a group, e.g. 0x0100 to 0x0103 for the four vendor
        /// fields.
        /// </summary>
        SCARD_ATTR_VENDOR_NAME = 0x00010100,
        SCARD_ATTR_VENDOR_IFD_TYPE = 0x00010101,
        SCARD_ATTR_VENDOR_IFD_VERSION = 0x00010102,
        SCARD_ATTR_VENDOR_IFD_SERIAL_NO = 0x00010103,
        SCARD_ATTR_CHANNEL_ID = 0x00020110,
        SCARD_ATTR_PROTOCOL_TYPES = 0x00030120,
        SCARD_ATTR_DEFAULT_CLK = 0x00030121,
        SCARD_ATTR_MAX_CLK = 0x00030122,
        SCARD_ATTR_DEFAULT_DATA_RATE = 0x00030123,
        SCARD_ATTR_MAX_DATA_RATE = 0x00030124,
        SCARD_ATTR_MAX_IFSD = 0x00030125,
        SCARD_ATTR_POWER_MGMT_SUPPORT = 0x00040131,
        SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE = 0x00050140,
        SCARD_ATTR_USER_AUTH_INPUT_DEVICE = 0x00050142,
        SCARD_ATTR_CHARACTERISTICS = 0x00060150,
        SCARD_ATTR_CURRENT_PROTOCOL_TYPE = 0x00080201,
        SCARD_ATTR_CURRENT_CLK = 0x00080202,
        SCARD_ATTR_CURRENT_F = 0x00080203,
        SCARD_ATTR_CURRENT_D = 0x00080204,
        SCARD_ATTR_CURRENT_N = 0x00080205,
        SCARD_ATTR_CURRENT_W = 0x00080206,
        SCARD_ATTR_CURRENT_IFSC = 0x00080207,
        SCARD_ATTR_CURRENT_IFSD = 0x00080208,
        SCARD_ATTR_CURRENT_BWT = 0x00080209,
        SCARD_ATTR_CURRENT_CWT = 0x0008020A,
        SCARD_ATTR_CURRENT_EBC_ENCODING = 0x0008020B,
        SCARD_ATTR_EXTENDED_BWT = 0x0008020C,
        SCARD_ATTR_ICC_PRESENCE = 0x00090300,
        SCARD_ATTR_ICC_INTERFACE_STATUS = 0x00090301,
        SCARD_ATTR_CURRENT_IO_STATE = 0x00090302,
        SCARD_ATTR_ATR_STRING = 0x00090303,
        SCARD_ATTR_ICC_TYPE_PER_ATR = 0x00090304,
        /// <summary>
        /// The entries in the 0x0007 group are not consecutive: their low words are 0xA000, 0xA003,
        /// 0xA005 and 0xA007.
        /// </summary>
        SCARD_ATTR_ESC_RESET = 0x0007A000,
        SCARD_ATTR_ESC_CANCEL = 0x0007A003,
        SCARD_ATTR_ESC_AUTHREQUEST = 0x0007A005,
        SCARD_ATTR_MAXINPUT = 0x0007A007,
        /// <summary>
        /// Entries from here on use the 0x7FFF group, which SCARD_ATTR_SUPRESS_T1_IFS_REQUEST also
        /// shares.
        /// </summary>
        SCARD_ATTR_DEVICE_UNIT = 0x7FFF0001,
        SCARD_ATTR_DEVICE_IN_USE = 0x7FFF0002,
        SCARD_ATTR_DEVICE_FRIENDLY_NAME_A = 0x7FFF0003,
        SCARD_ATTR_DEVICE_SYSTEM_NAME_A = 0x7FFF0004,
        SCARD_ATTR_DEVICE_FRIENDLY_NAME_W = 0x7FFF0005,
        SCARD_ATTR_DEVICE_SYSTEM_NAME_W = 0x7FFF0006,
        SCARD_ATTR_SUPRESS_T1_IFS_REQUEST = 0x7fff0007,
        /// <summary>
        /// The performance counters sit in their own 0x7FFE group and are numbered 1 to 3.
        /// </summary>
        SCARD_PERF_NUM_TRANSMISSIONS = 0x7FFE0001,
        SCARD_PERF_BYTES_TRANSMITTED = 0x7FFE0002,
        SCARD_PERF_TRANSMISSION_TIME = 0x7FFE0003,
    }
}
