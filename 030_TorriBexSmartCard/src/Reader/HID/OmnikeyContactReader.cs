using System;
using System.Runtime.InteropServices;
using System.Linq;
using TorriBex.SmartCard.Properties;
using System.Reflection;
using System.Text;

namespace TorriBex.SmartCard.Reader.HID
{
    /// <summary>
    /// OMNIKEY Memory Cards SmartCard Reader
    /// </summary>
    public class OmnikeyContactReader : PCSC.PCSCReader, IMemoryCardReader
    {
        /// <summary>
        /// The desktop and Windows CE libraries export the same I2C calls; each pair below is
        /// picked at run time by platform.
        /// </summary>
        [DllImport("scardsyn.dll")]
        private static extern OKERR SCardI2CInit(IntPtr cardHandle, IntPtr cardParameters, SCARD_I2C_TYPE cardType);

        [DllImport("scsyce.dll", EntryPoint = "SCardI2CInit")]
        private static extern OKERR SCardI2CInitCE(IntPtr cardHandle, IntPtr cardParameters, SCARD_I2C_TYPE cardType);

        [DllImport("scardsyn.dll")]
        private static extern OKERR SCardI2CReadData(IntPtr cardHandle, byte[] readBuffer, uint readBufferSize, uint address, uint bytesToRead);

        [DllImport("scsyce.dll", EntryPoint = "SCardI2CReadData")]
        private static extern OKERR SCardI2CReadDataCE(IntPtr cardHandle, byte[] readBuffer, uint readBufferSize, uint address, uint bytesToRead);

        [DllImport("scardsyn.dll")]
        private static extern OKERR SCardI2CWriteData(IntPtr cardHandle, byte[] writeBuffer, uint writeBufferSize, uint address, uint bytesToWrite);

        [DllImport("scsyce.dll", EntryPoint = "SCardI2CWriteData")]
        private static extern OKERR SCardI2CWriteDataCE(IntPtr cardHandle, byte[] writeBuffer, uint writeBufferSize, uint address, uint bytesToWrite);

        /// <summary>
        /// Field order and widths follow the native parameter block. PowerOnCard passes a null
        /// pointer instead, relying on a predefined card type.
        /// </summary>
        public struct SCARD_I2C_CARD_PARAMETERS
        {
            public byte PageSize;
            public byte NumberOfAddressBytes;
            public int MemorySize;
        }

        /// <summary>
        /// The native side reads these as plain integers by position, so entries must not be
        /// reordered or inserted.
        /// </summary>
        private enum SCARD_I2C_TYPE : int
        {
            NO_PREDEFINED_CARD_PARAMETERS = 0,
            ST14C02C,
            ST14C04C,
            ST14E32,
            M14C04,
            M14C16,
            M14C32,
            M14C64,
            M14128,
            M14256,
            GFM2K,
            GFM4K,
            GFM32K,
            AT24C01A,
            AT24C02,
            AT24C04,
            AT24C08,
            AT24C16,
            AT24C164,
            AT24C32,
            AT24C64,
            AT24C128,
            AT24C256,
            AT24CS128,
            AT24CS256,
            AT24C512,
            AT24C1024,
            I2C_TYPE_ENUM_TAIL
        }

        /// <summary>
        /// Status codes the native I2C calls return. Only OKERR_OK is tested here; any other value
        /// becomes a generic OmnikeyException.
        /// </summary>
        public enum OKERR : uint
        {
            OKERR_OK = 0x00000000,

            /*
             * Errors related to parameter check in the Omnikey CardMan library.
             */
            OKERR_PARM1 = 0x81000000,
            OKERR_PARM2 = 0x81000001,
            OKERR_PARM3 = 0x81000002,
            OKERR_PARM4 = 0x81000003,
            OKERR_PARM5 = 0x81000004,
            OKERR_PARM6 = 0x81000005,
            OKERR_PARM7 = 0x81000006,
            OKERR_PARM8 = 0x81000007,
            OKERR_PARM9 = 0x81000008,
            OKERR_PARM10 = 0x81000009,
            OKERR_PARM11 = 0x8100000A,
            OKERR_PARM12 = 0x8100000B,
            OKERR_PARM13 = 0x8100000C,
            OKERR_PARM14 = 0x8100000D,
            OKERR_PARM15 = 0x8100000E,
            OKERR_PARM16 = 0x8100000F,

            OKERR_PARM17 = 0x81000010,
            OKERR_PARM18 = 0x81000011,
            OKERR_PARM19 = 0x81000012,

            /* Secure Module Errors */
            OKERR_INSUFFICIENT_PRIV = 0x81100000, /* Insufficient privilege to access a SIM slot. */
            OKERR_PW_WRONG = 0x81100001, /* Password incorrect. */
            OKERR_PW_LOCKED = 0x81100002, /* Password locked. */
            OKERR_PW_TOO_SHORT = 0x81100003,                                     /* The password is too short. This refers to an overall shortness of the password,
                                                                                  * according to the passwords policy for the connection. This error is not generated
                                                                                  * if the password is provided via PC/SC-VERIFY.
                                                                                  */
            OKERR_PW_TOO_LONG = 0x81100004,                  /* The password is too long. */
            OKERR_PW_NOT_LOCKED = 0x81100005,                /* The user can unlock a password only if the password len is not 0. */

            /* CFG-File related errors */
            OKERR_ITEM_NOT_FOUND = 0x81200000,                    /* The cfg-file does not contain the requested entry. */
            OKERR_ITEMS_LEFT = 0x81200001,                                       /* The cfg-file contains left overs which require action by the user. */
            OKERR_INVALID_CFG_FILE = 0x81200002,                                  /* The cfg-file is corrupt or has been tampered with. */
            OKERR_SECTION_NOT_FOUND = 0x81200003,                                 /* No suck section in cfg-file. */
            OKERR_ENTRY_NOT_FOUND = 0x81200004,                                   /* No such entry in cfg-file section. */
            OKERR_NO_MORE_SECTIONS = 0x81200005,                                  /* There are no more sections in enumeration. */
            OKERR_ITEM_ALREADY_EXISTS = 0x81200006,                               /* Cfg-file section already contains item. */
            OKERR_ITEM_EXPIRED = 0x81200007,                                      /* The data item in the cfg-file has expired. */

            OKERR_UNEXPECTED_RET_VALUE = 0x81300000, /* The return value to a function was not the expected */
            OKERR_COMMUNICATE = 0x81300001,                                  /* Communication error in data exchange or asymmetric crypto. */
            OKERR_NOT_ENOUGH_MEMORY = 0x81300002, /* There is not enough memory available to allocate other memory buffers */
            OKERR_BUFFER_OVERFLOW = 0x81300003, /* This error can occur, if the response data are longer as could be stored in the provided buffer
                                                  * even with dynamic memory management. */
            OKERR_TIMEOUT = 0x81300004,                                      /* Timeout error. */
            OKERR_NOT_SUPPORTED = 0x81300005, /* The version of the OMNIKEY Framework does not support this request or algorithm. */
            OKERR_ILLEGAL_ARGUMENT = 0x81300006, /* This generic error code will be replaced by individual error codes in the future. */
            OKERR_READ_FIO = 0x81300007, /* Reading file did not succeed */
            OKERR_WRITE_FIO = 0x81300008, /* Writing to file did not succeed */
            OKERR_INVALID_HANDLE = 0x81300009, /* Invalid handle (contextHandle, cardHandle...) is used.*/
            OKERR_GENERAL_FAILURE = 0x8130000A, /* Not yet handled failure has been triggered. */
            OKERR_FILE_NOT_FOUND = 0x8130000B, /* Try to read not existing file */
            OKERR_OPEN_FILE = 0x8130000C, /* Cannot open file for unknown reason */
            OKERR_SEM_USED = 0x8130000D, /* semophore used by other appli, wait release or ignore it */
            OKERR_NOP = 0x81F00001, /* No operation has been performed. This error is returned for
                                     * semaphore releases or net open/close. */
            OKERR_NOK = 0x81F00002,                 /* This error can occur, if the response data are longer as could be stored in the provided buffer. */
            OKERR_FWBUG = 0x81F00003, /* This error indicates a not expected framework error which should not occur. */
            OKERR_INIT = 0x81F00004,                               /* The Omnikey Framework has to called with the right initialize and finalize calls. */
            OKERR_FIO = 0x81F00005,                               /* The call for a File I/O Operation failed. (Added with Version 1.4.4) */
            OKERR_ALLOC = 0x81F00006, /* A allocation failed for some reason (Added with Version 1.4.4) */

            /**
             * The difference between OKERR_SESSION_ERR and OKERR_ACCESS_ERR is the following:
             * <ul>
             *  <li>OKERR_SESSION_ERR will be returned if the Framework has detected an internal state violation.
             *      The state machine for connection build-up and tear-down has been violated. It's very likely that
             *      it's a internal behavior in the framework.
             *  <li>OKERR_ACCESS_ERR is returned if the state machine was valid but the access to the underlying
             *      communication stack (PC/SC or NetBuffer functions) failed due to invalid handles.
             *      This does not assume an internal error in the framework but is might be caused by a user
             *      error. E.g. after a PC/SC call the SIM has been removed and the user tries to reuse it now
             *      or the server appli was terminated while a session is active.
             * </ul>
             **/
            OKERR_SESSION_ERR = 0x81F00007, /* Wrong mode or state of FW-Interface. */
            OKERR_ACCESS_ERR = 0x81F00008, /* Access to card resources etc. denied. */

            OKERR_OPEN_FAILURE = 0x81F00009, /* Failure in in underlying network or PC/SC function.*/
            OKERR_CARD_NOT_POWERED = 0x81F0000A, /* Card found, but not powered. Call SCardPowerOn first.*/
            OKERR_ILLEGAL_CARDTYPE = 0x81F0000B, /* Memory cards not supported in server/proxy mode.*/
            OKERR_CARD_NOT_INSERTED = 0x81F0000C, /* No card inserted in given reader slot.*/
            OKERR_NO_DRIVER = 0x81F0000D, /* Invalid name of reader given.*/
            OKERR_OUT_OF_SERVICE = 0x81F0000E, /* Card out of service. Can't be used.*/
            OKERR_EOF_REACHED = 0x81F0000F, /* Card returned EOF received.*/
            OKERR_ON_BLACKLIST = 0x81F00010, /* Illegal file id.*/
            OKERR_CONSISTENCY_CHECK = 0x81F00011, /* Consistency check of file(s) failed.*/
            OKERR_IDENTITY_MISMATCH = 0x81F00012, /* Couldn't match saved identity of card when (re)opening.*/
            OKERR_MULTIPLE_ERRORS = 0x81F00013, /* Multiple error conditions detected.*/
            OKERR_ILLEGAL_DRIVER = 0x81F00014, /* Tried to use a non-supported driver.*/
            OKERR_ILLEGAL_FW_RELEASE = 0x81F00015, /* Can't use module with this PC/SC-Lite release.*/
            OKERR_NO_CARDREADER = 0x81F00016, /* Card found, is removed again or reader powered off. */
            OKERR_IPC_FAULT = 0x81F00017, /* IPC call failed. OS maybe low on resources, retry. */
            OKERR_WAIT_AND_RETRY = 0x81F00018, /* Module could be locked by another PC application. */

            /*
             * Errors returned by the PC/SC API. This area can be used in order to report
             * additional errors from the PC/SC API directly through the OMNIKEY API.
             */
            OKERR_SCARD__E_CANCELLED = 0x80100002,
            OKERR_SCARD__E_INVALID_HANDLE = 0x80100003,
            OKERR_SCARD__E_INVALID_PARAMETER = 0x80100004,
            OKERR_SCARD__E_INVALID_TARGET = 0x80100005,
            OKERR_SCARD__E_NO_MEMORY = 0x80100006,
            OKERR_SCARD__F_WAITED_TOO_LONG = 0x80100007,
            OKERR_SCARD__E_INSUFFICIENT_BUFFER = 0x80100008,
            OKERR_SCARD__E_TIMEOUT = 0x8010000A,
            OKERR_SCARD__E_SHARING_VIOLATION = 0x8010000B,
            OKERR_SCARD__E_NO_SMARTCARD = 0x8010000C,
            OKERR_SCARD__E_UNKNOWN_CARD = 0x8010000D,
            OKERR_SCARD__E_CANT_DISPOSE = 0x8010000E,
            OKERR_SCARD__E_PROTO_MISMATCH = 0x8010000F,
            OKERR_SCARD__E_NOT_READY = 0x80100010,
            OKERR_SCARD__E_INVALID_VALUE = 0x80100011,
            OKERR_SCARD__E_SYSTEM_CANCELLED = 0x80100012,
            OKERR_SCARD__F_COMM_ERROR = 0x80100013,
            OKERR_SCARD__F_UNKNOWN_ERROR = 0x80100014,
            OKERR_SCARD__E_INVALID_ATR = 0x80100015,
            OKERR_SCARD__E_NOT_TRANSACTED = 0x80100016,
            OKERR_SCARD__E_READER_UNAVAILABLE = 0x80100017,
            OKERR_SCARD__P_SHUTDOWN = 0x80100018,
            OKERR_SCARD__E_PCI_TOO_SMALL = 0x80100019,
            OKERR_SCARD__E_READER_UNSUPPORTED = 0x8010001A,
            OKERR_SCARD__E_DUPLICATE_READER = 0x8010001B,
            OKERR_SCARD__E_NO_SERVICE = 0x8010001D,
            OKERR_SCARD__E_SERVICE_STOPPED = 0x8010001E,
            OKERR_SCARD__E_UNEXPECTED = 0x8010001F,
            OKERR_SCARD__E_ICC_INSTALLATION = 0x80100020,
            OKERR_SCARD__E_ICC_CREATEORDER = 0x80100021,
            OKERR_SCARD__E_UNSUPPORTED_FEATURE = 0x80100022,
            OKERR_SCARD__E_DIR_NOT_FOUND = 0x80100023,
            OKERR_SCARD__E_FILE_NOT_FOUND = 0x80100024,
            OKERR_SCARD__E_NO_DIR = 0x80100025,
            OKERR_SCARD__E_NO_FILE = 0x80100026,
            OKERR_SCARD__E_NO_ACCESS = 0x80100027,
            OKERR_SCARD__E_WRITE_TOO_MANY = 0x80100028,
            OKERR_SCARD__E_BAD_SEEK = 0x80100029,
            OKERR_SCARD__E_INVALID_CHV = 0x8010002A,
            OKERR_SCARD__E_UNKNOWN_RES_MNG = 0x8010002B,
            OKERR_SCARD__E_NO_SUCH_CERTIFICATE = 0x8010002C,
            OKERR_SCARD__E_CERTIFICATE_UNAVAILABLE = 0x8010002D,
            OKERR_SCARD__E_NO_READERS_AVAILABLE = 0x8010002E,
            OKERR_SCARD__E_COMM_DATA_LOST = 0x8010002F,
            OKERR_SCARD__W_UNSUPPORTED_CARD = 0x80100065,
            OKERR_SCARD__W_UNRESPONSIVE_CARD = 0x80100066,
            OKERR_SCARD__W_UNPOWERED_CARD = 0x80100067,
            OKERR_SCARD__W_RESET_CARD = 0x80100068,
            OKERR_SCARD__W_REMOVED_CARD = 0x80100069,
            OKERR_SCARD__W_SECURITY_VIOLATION = 0x8010006A,
            OKERR_SCARD__W_WRONG_CHV = 0x8010006B,
            OKERR_SCARD__W_CHV_BLOCKED = 0x8010006C,
            OKERR_SCARD__W_EOF = 0x8010006D,
            OKERR_SCARD__W_CANCELLED_BY_USER = 0x8010006E
        }

        /// <summary>
        /// OMNIKEY Memory Cards SmartCard Reader constructor
        /// </summary>
        public OmnikeyContactReader()
        {
        }

        /// <summary>
        /// OMNIKEY Memory Cards SmartCard Reader constructor
        /// </summary>
        public OmnikeyContactReader(string readerName)
            : base(readerName)
        {
        }

        /// <summary>
        /// For a card whose ATR matches the generic I2C pattern, initialises it as AT24C16 and
        /// replaces the ATR with an ASCII tag. Callers then see "AT24C16SC" instead of the raw ATR.
        /// </summary>
        public override byte[] PowerOnCard()
        {
            byte[] atr = base.PowerOnCard();

            // SequenceEqual requires an exact 6-byte match; a longer ATR with the same prefix is
            // left alone.
            if (atr.SequenceEqual(new byte[] { 0x3b, 0x04, (byte)'I', (byte)'2', (byte)'C', (byte)'.' }))
            {
                // A null parameter pointer relies on the predefined AT24C16 layout rather than a
                // custom parameter block.
                var result = InitMemoryCard(CardHandle, IntPtr.Zero, SCARD_I2C_TYPE.AT24C16);

                if (result == OKERR.OKERR_OK)
                {
                    atr = Encoding.ASCII.GetBytes("AT24C16SC");
                }
                else
                {
                    throw new OmnikeyException();
                }
            }

            return atr;
        }

        /// <summary>
        /// Reads bytes in a contact card memory.
        /// </summary>
        /// <param name="zone">Zone where the memory will be read.</param>
        /// <param name="offset">Offset where the memory will be read.</param>
        /// <param name="bytes">Number of bytes to be read.</param>
        /// <returns></returns>
        public byte[] ReadMemory(int zone, int offset, int bytes)
        {
            // Buffer size and bytes to read are both set from bytes. A negative count throws here
            // before any native call.
            byte[] readBuffer = new byte[bytes];

            var result = ReadMemoryCard(CardHandle, readBuffer, (uint)readBuffer.Length, (uint)offset, (uint)bytes);

            if (result != OKERR.OKERR_OK)
            {
                throw new OmnikeyException();
            }

            return readBuffer;
        }

        /// <summary>
        /// Writes bytes in a contact card memory.
        /// </summary>
        /// <param name="zone">Zone where the memory will be written.</param>
        /// <param name="offset">Offset where the memory will be written.</param>
        /// <param name="data">Bytes to be written.</param>
        /// <param name="dataOffset">Offset to start reading bytes</param>
        /// <param name="dataLength">Length of bytes to read</param>
        public void WriteMemory(int zone, int offset, byte[] data, int dataOffset, int dataLength)
        {
            // Only the dataLength slice starting at dataOffset is copied, so the native call never
            // sees bytes outside that window. Array.Copy throws if the range exceeds data.
            byte[] writeBuffer = new byte[dataLength];

            Array.Copy(data, dataOffset, writeBuffer, 0, dataLength);

            var result = WriteMemoryCard(CardHandle, writeBuffer, (uint)dataLength, (uint)offset, (uint)dataLength);

            if (result != OKERR.OKERR_OK)
            {
                throw new OmnikeyException();
            }
        }

        /// <summary>
        /// These wrappers pick the Windows CE or desktop library on each call; they share one
        /// signature so callers stay platform-neutral.
        /// </summary>
        private OKERR InitMemoryCard(IntPtr cardHandle, IntPtr cardParameters, SCARD_I2C_TYPE cardType)
        {
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
            {
                return SCardI2CInitCE(cardHandle, cardParameters, cardType);
            }
            else
            {
                return SCardI2CInit(cardHandle, cardParameters, cardType);
            }
        }

        private OKERR ReadMemoryCard(IntPtr cardHandle, byte[] readBuffer, uint readBufferSize, uint address, uint bytesToRead)
        {
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
            {
                return SCardI2CReadDataCE(cardHandle, readBuffer, readBufferSize, address, bytesToRead);
            }
            else
            {
                return SCardI2CReadData(cardHandle, readBuffer, readBufferSize, address, bytesToRead);
            }
        }

        private OKERR WriteMemoryCard(IntPtr cardHandle, byte[] writeBuffer, uint writeBufferSize, uint address, uint bytesToWrite)
        {
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
            {
                return SCardI2CWriteDataCE(cardHandle, writeBuffer, writeBufferSize, address, bytesToWrite);
            }
            else
            {
                return SCardI2CWriteData(cardHandle, writeBuffer, writeBufferSize, address, bytesToWrite);
            }
        }
    }
}
