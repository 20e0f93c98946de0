using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Reader.PCSC
{
    /// <summary>
    /// A smart card reader reached through the PC/SC resource manager (winscard). Open establishes
    /// the context, PowerOnCard connects to the card and ExchangeAPDU transmits to it.
    /// </summary>
    public class PCSCReader : IReader
    {
        #region Enums
        /// <summary>
        /// PC/SC return codes
        /// </summary>
        public enum ScardError : uint
        {
            SCARD_S_SUCCESS = 0,
            SCARD_F_INTERNAL_ERROR = 0x80100001,
            SCARD_E_CANCELLED = 0x80100002,
            SCARD_E_INVALID_HANDLE = 0x80100003,
            SCARD_E_INVALID_PARAMETER = 0x80100004,
            SCARD_E_NO_MEMORY = 0x80100006,
            SCARD_E_INSUFFICIENT_BUFFER = 0x80100008,
            SCARD_E_UNKNOWN_READER = 0x80100009,
            SCARD_E_TIMEOUT = 0x8010000A,
            SCARD_E_SHARING_VIOLATION = 0x8010000B,
            SCARD_E_NO_SMARTCARD = 0x8010000C,
            SCARD_E_PROTO_MISMATCH = 0x8010000F,
            SCARD_E_NOT_READY = 0x80100010,
            SCARD_F_COMM_ERROR = 0x80100013,
            SCARD_F_UNKNOWN_ERROR = 0x80100014,
            SCARD_E_READER_UNAVAILABLE = 0x80100017,
            SCARD_E_NO_SERVICE = 0x8010001D,
            SCARD_E_SERVICE_STOPPED = 0x8010001E,
            SCARD_E_NO_READERS_AVAILABLE = 0x8010002E,
            SCARD_W_UNRESPONSIVE_CARD = 0x80100066,
            SCARD_W_UNPOWERED_CARD = 0x80100067,
            SCARD_W_RESET_CARD = 0x80100068,
            SCARD_W_REMOVED_CARD = 0x80100069,
        }

        /// <summary>
        /// Reader states of SCardGetStatusChange
        /// </summary>
        [Flags]
        public enum ScardApplicationState : uint
        {
            SCARD_STATE_UNAWARE = 0x0000,
            SCARD_STATE_IGNORE = 0x0001,
            SCARD_STATE_CHANGED = 0x0002,
            SCARD_STATE_UNKNOWN = 0x0004,
            SCARD_STATE_UNAVAILABLE = 0x0008,
            SCARD_STATE_EMPTY = 0x0010,
            SCARD_STATE_PRESENT = 0x0020,
            SCARD_STATE_ATRMATCH = 0x0040,
            SCARD_STATE_EXCLUSIVE = 0x0080,
            SCARD_STATE_INUSE = 0x0100,
            SCARD_STATE_MUTE = 0x0200,
        }

        /// <summary>
        /// What is done with the card on disconnect
        /// </summary>
        public enum ScardCardDisposition : uint
        {
            SCARD_LEAVE_CARD = 0,
            SCARD_RESET_CARD = 1,
            SCARD_UNPOWER_CARD = 2,
            SCARD_EJECT_CARD = 3,
        }

        /// <summary>
        /// Card protocols
        /// </summary>
        [Flags]
        public enum ScardProtocol : uint
        {
            SCARD_PROTOCOL_UNDEFINED = 0,
            SCARD_PROTOCOL_T0 = 1,
            SCARD_PROTOCOL_T1 = 2,
            SCARD_PROTOCOL_RAW = 0x10000,
        }
        #endregion

        #region Native
        const uint SCARD_SCOPE_USER = 0;
        const uint SCARD_SHARE_SHARED = 2;
        const uint SCARD_ATTR_ATR_STRING = 0x00090303;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        struct SCARD_READERSTATE
        {
            public string szReader;
            public IntPtr pvUserData;
            public uint dwCurrentState;
            public uint dwEventState;
            public uint cbAtr;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
            public byte[] rgbAtr;
        }

        [StructLayout(LayoutKind.Sequential)]
        struct SCARD_IO_REQUEST
        {
            public uint dwProtocol;
            public uint cbPciLength;
        }

        [DllImport("winscard.dll")]
        static extern uint SCardEstablishContext(uint dwScope, IntPtr pvReserved1, IntPtr pvReserved2, out IntPtr phContext);
        [DllImport("winscard.dll")]
        static extern uint SCardReleaseContext(IntPtr hContext);
        [DllImport("winscard.dll", CharSet = CharSet.Unicode)]
        static extern uint SCardListReaders(IntPtr hContext, string mszGroups, char[] mszReaders, ref uint pcchReaders);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        static extern uint SCardConnect(IntPtr hContext, string szReader, uint dwShareMode, uint dwPreferredProtocols, out IntPtr phCard, out uint pdwActiveProtocol);
        [DllImport("winscard.dll")]
        static extern uint SCardDisconnect(IntPtr hCard, ScardCardDisposition dwDisposition);
        [DllImport("winscard.dll")]
        static extern uint SCardGetAttrib(IntPtr hCard, uint dwAttrId, byte[] pbAttr, ref uint pcbAttrLen);
        [DllImport("winscard.dll")]
        static extern uint SCardTransmit(IntPtr hCard, ref SCARD_IO_REQUEST pioSendPci, byte[] pbSendBuffer, uint cbSendLength, IntPtr pioRecvPci, byte[] pbRecvBuffer, ref uint pcbRecvLength);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        static extern uint SCardGetStatusChange(IntPtr hContext, uint dwTimeout, [In, Out] SCARD_READERSTATE[] rgReaderStates, uint cReaders);
        [DllImport("winscard.dll")]
        static extern uint SCardCancel(IntPtr hContext);
        [DllImport("winscard.dll")]
        static extern uint SCardControl(IntPtr hCard, uint dwControlCode, byte[] lpInBuffer, uint nInBufferSize, byte[] lpOutBuffer, uint nOutBufferSize, out uint lpBytesReturned);

        /// <summary>
        /// Establishes a resource manager context. A machine without the PC/SC library answers as
        /// PC/SC does when its service is not running.
        /// </summary>
        static ScardError EstablishContext(out IntPtr context)
        {
            try
            {
                return (ScardError)SCardEstablishContext(SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, out context);
            }
            catch (DllNotFoundException)
            {
                context = IntPtr.Zero;
                return ScardError.SCARD_E_NO_SERVICE;
            }
        }
        #endregion

        #region Constructors
        public PCSCReader()
        {
        }

        public PCSCReader(string readerName)
        {
            Name = readerName;
        }

        ~PCSCReader()
        {
            Dispose(false);
        }
        #endregion

        #region Properties
        /// <summary>
        /// The readers PC/SC name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// True once Open has established the resource manager context
        /// </summary>
        public bool IsOpen { get { return ResourceManagerHandle != IntPtr.Zero; } }

        /// <summary>
        /// Handle of the connected card, zero when no card is powered
        /// </summary>
        protected IntPtr CardHandle { get; set; }

        /// <summary>
        /// Handle of the PC/SC resource manager context
        /// </summary>
        protected IntPtr ResourceManagerHandle { get; set; }

        /// <summary>
        /// Protocol negotiated with the card
        /// </summary>
        protected ScardProtocol Protocol { get; set; }
        #endregion

        #region Static
        /// <summary>
        /// Lists the PC/SC readers known to the resource manager
        /// </summary>
        public static ScardError ListReaders(out string[] readers)
        {
            readers = null;
            IntPtr context;
            ScardError result = EstablishContext(out context);
            if (result != ScardError.SCARD_S_SUCCESS)
                return result;
            try
            {
                uint length = 0;
                result = (ScardError)SCardListReaders(context, null, null, ref length);
                if (result == ScardError.SCARD_E_NO_READERS_AVAILABLE)
                {
                    readers = new string[0];
                    return result;
                }
                if (result != ScardError.SCARD_S_SUCCESS)
                    return result;
                char[] names = new char[length];
                result = (ScardError)SCardListReaders(context, null, names, ref length);
                if (result == ScardError.SCARD_S_SUCCESS)
                    readers = new string(names, 0, (int)length).Split(new char[] { '\0' }, StringSplitOptions.RemoveEmptyEntries);
                return result;
            }
            finally
            {
                SCardReleaseContext(context);
            }
        }
        #endregion

        #region IReader
        public virtual void Open()
        {
            if (string.IsNullOrEmpty(Name))
                throw new PCSCException(Resource.ReaderNameNotSetException, ScardError.SCARD_E_UNKNOWN_READER);
            if (IsOpen)
                return;
            IntPtr context;
            ScardError result = EstablishContext(out context);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardEstablishContextException, result);
            ResourceManagerHandle = context;
        }

        public virtual void Close()
        {
            if (CardHandle != IntPtr.Zero)
                PowerOffCard();
            if (ResourceManagerHandle != IntPtr.Zero)
            {
                SCardReleaseContext(ResourceManagerHandle);
                ResourceManagerHandle = IntPtr.Zero;
            }
        }

        public virtual bool CardPresent()
        {
            return (GetStatus(ScardApplicationState.SCARD_STATE_UNAWARE, 0) & ScardApplicationState.SCARD_STATE_PRESENT) == ScardApplicationState.SCARD_STATE_PRESENT;
        }

        /// <summary>
        /// Connects to the card (shared, T=0 or T=1) and returns its ATR
        /// </summary>
        public virtual byte[] PowerOnCard()
        {
            CheckContext();
            if (CardHandle != IntPtr.Zero)
                PowerOffCard();
            IntPtr card;
            uint protocol;
            ScardError result = (ScardError)SCardConnect(ResourceManagerHandle, Name, SCARD_SHARE_SHARED, (uint)(ScardProtocol.SCARD_PROTOCOL_T0 | ScardProtocol.SCARD_PROTOCOL_T1), out card, out protocol);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardConnectException, result);
            CardHandle = card;
            Protocol = (ScardProtocol)protocol;

            uint atrLength = 36;
            byte[] atr = new byte[atrLength];
            result = (ScardError)SCardGetAttrib(CardHandle, SCARD_ATTR_ATR_STRING, atr, ref atrLength);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardConnectException, result);
            Array.Resize(ref atr, (int)atrLength);
            return atr;
        }

        public virtual void PowerOffCard()
        {
            if (CardHandle == IntPtr.Zero)
                return;
            ScardError result = (ScardError)SCardDisconnect(CardHandle, ScardCardDisposition.SCARD_UNPOWER_CARD);
            CardHandle = IntPtr.Zero;
            Protocol = ScardProtocol.SCARD_PROTOCOL_UNDEFINED;
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardDisconnectException, result);
        }

        /// <summary>
        /// Sends a command APDU and returns the response with its status word
        /// </summary>
        public virtual byte[] ExchangeAPDU(byte[] command)
        {
            CheckCard();
            if (Protocol == ScardProtocol.SCARD_PROTOCOL_UNDEFINED)
                throw new PCSCException(Resource.ProtocolNotSetException, ScardError.SCARD_E_PROTO_MISMATCH);
            SCARD_IO_REQUEST pci = new SCARD_IO_REQUEST { dwProtocol = (uint)Protocol, cbPciLength = 8 };
            byte[] response = new byte[65538];
            uint length = (uint)response.Length;
            ScardError result = (ScardError)SCardTransmit(CardHandle, ref pci, command, (uint)command.Length, IntPtr.Zero, response, ref length);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardTransmitException, result);
            Array.Resize(ref response, (int)length);
            return response;
        }
        #endregion

        #region Status
        /// <summary>
        /// Waits up to timeout milliseconds for the reader state to differ from currentState and
        /// returns the new state. A timeout returns currentState.
        /// </summary>
        public virtual ScardApplicationState GetStatus(ScardApplicationState currentState, int timeout)
        {
            CheckContext();
            SCARD_READERSTATE[] states = new SCARD_READERSTATE[1];
            states[0].szReader = Name;
            states[0].dwCurrentState = (uint)currentState;
            states[0].rgbAtr = new byte[36];
            ScardError result = (ScardError)SCardGetStatusChange(ResourceManagerHandle, (uint)timeout, states, 1);
            if (result == ScardError.SCARD_E_TIMEOUT)
                return currentState;
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardGetStatusChangeException, result);
            return (ScardApplicationState)states[0].dwEventState;
        }

        /// <summary>
        /// Ends a pending GetStatus wait
        /// </summary>
        public virtual void Cancel()
        {
            CheckContext();
            ScardError result = (ScardError)SCardCancel(ResourceManagerHandle);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new PCSCException(Resource.SCardCancelError, result);
        }

        /// <summary>
        /// Sends a control code to the reader driver over the connected card handle
        /// </summary>
        protected ScardError Control(uint controlCode, byte[] input, byte[] output, out uint returned)
        {
            CheckCard();
            return (ScardError)SCardControl(CardHandle, controlCode, input, (uint)input.Length, output, (uint)output.Length, out returned);
        }

        void CheckContext()
        {
            if (ResourceManagerHandle == IntPtr.Zero)
                throw new PCSCException(Resource.ContextNotSetException, ScardError.SCARD_E_INVALID_HANDLE);
        }

        void CheckCard()
        {
            if (CardHandle == IntPtr.Zero)
                throw new PCSCException(Resource.SmartCardHandleNotSetException, ScardError.SCARD_E_INVALID_HANDLE);
        }
        #endregion

        public override string ToString()
        {
            return Name;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            try
            {
                Close();
            }
            catch { }
        }
    }
}
