/*
 * Extends the PC/SC reader so that a memory card the standard driver cannot handle is reached
 * through the native MCard functions instead. PowerOnCard tries the base power-on first. If the
 * returned ATR matches a fixed byte pattern, or the base call throws, it opens an MCard context,
 * connects in forced mode as an AT24C16SC card, and returns that type name in ASCII as the ATR.
 * The two handle fields hold this state, and ReadMemory and WriteMemory only work after
 * PowerOnCard has taken that path. Close, PowerOffCard and the finalizer release the card handle
 * before the context.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading;
using System.Runtime.InteropServices;

using TorriBex.SmartCard;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Reader.SCM
{
    public class SCMContactReader : PCSCReader, IMemoryCardReader
    {
        #region API Constants and Enums

        /// <summary>
        /// Only FORCED_MODE is passed to MCardConnect in this class, always together with an
        /// explicit card type.
        /// </summary>
        private enum ConnectMode : uint
        {
            FORCED_MODE			= 0x00000000,
            INTELLIGENT_MODE	= 0x00000001,
        }

        private enum AttributeID : uint
        {
            MCARD_ATTR_TYPE			= 0x00000000,
            MCARD_ATTR_PROTOCOL		= 0x00000001,
            MCARD_ATTR_FEATURES		= 0x00000002,
            MCARD_ATTR_MEMORY		= 0x00000003,
            MCARD_ATTR_PIN			= 0x00000004,
            MCARD_ATTR_CR			= 0x00000005,
            MCARD_ATTR_COUNTERS		= 0x00000006,
            MCARD_ATTR_CLOCK		= 0x00000007,
            MCARD_ATTR_BIT_ORDER	= 0x00000008,
            MCARD_ATTR_CONFIGURATION	= 0x00000009,
        }

        /// <summary>
        /// Public because SCMException exposes it as ErrorCode. ReadMemory, WriteMemory and
        /// PowerOnCard treat any value other than MCARD_S_SUCCESS as failure, including the W
        /// warning codes.
        /// </summary>
        public enum MCardError : uint
        {
	        MCARD_S_SUCCESS					= 0x00000000,

	        // general errors
	        MCARD_E_INTERNAL_ERROR			= 0xA00F0001,
	        MCARD_E_NOT_IMPLEMENTED			= 0xA00F0002,
	        MCARD_E_NOT_INITIALIZED			= 0xA00F0003,
	        MCARD_E_INCOMPATIBLE_READER		= 0xA00F0004,
	        MCARD_E_UNKNOWN_CARD			= 0xA00F0005,

	        // parameter errors
	        MCARD_E_BUFFER_TOO_SMALL		= 0xA00F0011,
	        MCARD_E_INVALID_PARAMETER		= 0xA00F0012,

	        // communication errors
	        MCARD_E_PROTO_MISMATCH			= 0xA00F0021,
	        MCARD_E_PROTOCOL_ERROR			= 0xA00F0022,
	        MCARD_E_CHAL_RESP_FAILED		= 0xA00F0023,

	        // card memory errors
	        MCARD_E_INVALID_MEMORY_RANGE	= 0xA00F0024,
	        MCARD_E_INVALID_MEMORY_ZONE_ID	= 0xA00F0031,
	        MCARD_E_INVALID_PIN_ID			= 0xA00F0032,
	        MCARD_E_INVALID_CHAL_RESP_ID	= 0xA00F0033,
	        MCARD_E_ERASURE_NEEDED			= 0xA00F0034,
	        MCARD_E_BITORDER_CHANGED		= 0xA00F0035,

	        // warnings
	        MCARD_W_NOT_ALL_DATA_READ		= 0xA00F0066,
	        MCARD_W_NOT_ALL_DATA_WRITTEN	= 0xA00F0067,
	        MCARD_W_PIN_VERIFY_NEEDED		= 0xA00F0076,
	        MCARD_W_PIN_VERIFY_FAILED		= 0xA00F0077,
	        MCARD_W_NO_PIN_ATTEMPTS_LEFT	= 0xA00F0078,
	        MCARD_W_NO_UNITS_TO_DECREMENT	= 0xA00F0079,
	        MCARD_W_REMOVED_CARD			= 0xA00F0086,
	        MCARD_W_TIMEOUT					= 0xA00F0096,
	        MCARD_W_ABORTED					= 0xA00F0097,
	        MCARD_W_PROTECTED_AREA			= 0xA00F0098,
        } ;
	

        private enum MemoryCardType : byte
        {
	        MCARDTYPE_UNKNOWN		= 0,
	        MCARDTYPE_SLE4406		= 1,
	        MCARDTYPE_SLE4418		= 2,
	        MCARDTYPE_SLE4428		= 3,
	        MCARDTYPE_SLE4432		= 4,
	        MCARDTYPE_SLE4436		= 5,
	        MCARDTYPE_SLE4442		= 6,
	        MCARDTYPE_SLE5536		= 7,
	        MCARDTYPE_AT24C01ASC	= 8,
	        MCARDTYPE_AT24C02SC		= 9,
	        MCARDTYPE_AT24C04SC		= 10,
	        MCARDTYPE_AT24C08SC		= 11,
	        MCARDTYPE_AT24C16SC		= 12,
	        MCARDTYPE_AT24C32SC		= 13,
	        MCARDTYPE_AT24C64SC		= 14,
	        MCARDTYPE_AT24C128SC	= 15,
	        MCARDTYPE_AT24C256SC	= 16,
	        MCARDTYPE_AT24C512SC	= 17,
	        MCARDTYPE_AT88SC153		= 18,
	        MCARDTYPE_AT88SC1608	= 19,
	        MCARDTYPE_SLE4404		= 20,
	        MCARDTYPE_AT24C1024SC	= 21,
	        MCARDTYPE_AT88SC1003	= 22,
	        MCARDTYPE_ST1331		= 23,
	        MCARDTYPE_ST14C02C		= 24,
        }

        #endregion

        #region API Library functions

        /// <summary>
        /// Writes the new context into mcardContext by reference. OpenMemoryCardAPI ignores the
        /// returned status, so callers judge success by whether the context is still IntPtr.Zero.
        /// </summary>
        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardInitialize(IntPtr scardContext, String readerName, ref IntPtr mcardContext, out UInt32 dllVersion);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardShutdown(IntPtr mcardContext);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardConnect(IntPtr mcardContext, ConnectMode connectMode, MemoryCardType cardType, out IntPtr mcard);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardGetAttrib(IntPtr mcard, AttributeID attrId, byte[] attr, ref UInt32 attrLen);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardReadMemory(IntPtr mcard, byte memZone, UInt32 offset, byte[] readBuffer, ref UInt32 readLen);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardWriteMemory(IntPtr mcard, byte memZone, UInt32 offset, byte[] writeBuffer, ref UInt32 writeLen);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardDisconnect(IntPtr mcard, ScardCardDisposition disposition);

        [DllImport("MCSCM.dll")]
        private static extern MCardError MCardWaitForCardState(IntPtr mcard, ScardApplicationState expectedCardState, ref ScardApplicationState cardState, UInt32 timeout);        
        #endregion
        #region Private instance fields

        /// <summary>
        /// Set by MCardConnect in PowerOnCard and cleared by CloseMemoryCard. IntPtr.Zero means no
        /// memory card is connected, and ReadMemory and WriteMemory throw in that case.
        /// </summary>
        IntPtr mcardHandle = IntPtr.Zero;
        /// <summary>
        /// Set by OpenMemoryCardAPI and cleared by CloseMemoryCardAPI. A non-zero value also moves
        /// CardPresent and GetStatus onto the MCard path.
        /// </summary>
        IntPtr mcardContext = IntPtr.Zero;

        #endregion

        #region Constructor methods
        public SCMContactReader()
            : base()
        { }

        public SCMContactReader(String readerName) : base(readerName) { }

        //Called when being garbage collected.
        ~SCMContactReader()
        {
            //Ensure the memory card and reader connections are released.
            Close();
        }
        #endregion

        #region Override methods

        /// <summary>
        /// The card handle is released before the context it came from, and the context before the
        /// base resources, because OpenMemoryCardAPI builds the context from the base
        /// ResourceManagerHandle.
        /// </summary>
        public override void Close()
        {
            CloseMemoryCard();
            CloseMemoryCardAPI();

            base.Close();
        }

        public override byte[] PowerOnCard()
        {
            byte[] atr = null;

            //Ensure we close out any connection to a memory card the next time we open
            //connection to the SCM card.
            CloseMemoryCard();

            try
            {
                // Any exception in this try block goes to the catch below and retries the MCard
                // connect. That includes this call failing and the SCMException from a failed
                // connect.
                atr = base.PowerOnCard();

                //If the standard ATR returned from AT24C16SC is returned; switch to the MCard API to communicate with the device.
                if (atr.SequenceEqual<byte>(new byte[] { 0x3B, 0x07, 0x55, 0x4E, 0x4B, 0x4E, 0x4F, 0x57, 0x4E }))
                {
                    //Power off the card, so we can generate an ATR from our memory card API
                    PowerOffCard();

                    OpenMemoryCardAPI();

                    // OpenMemoryCardAPI swallows its own failures, so a zero context here is the
                    // only sign that initialisation did not work.
                    if (mcardContext != IntPtr.Zero)
                    {
                        MCardError status = MCardConnect(mcardContext, ConnectMode.FORCED_MODE, MemoryCardType.MCARDTYPE_AT24C16SC, out mcardHandle);

                        if (status == MCardError.MCARD_S_SUCCESS)
                            atr = Encoding.ASCII.GetBytes("AT24C16SC");
                        else
                            throw new SCMException(Properties.Resource.MCardConnectException, status);
                    }
                    else
                        throw new SCMException(Properties.Resource.MCardConnectException, MCardError.MCARD_E_INTERNAL_ERROR);
                }
            }
            catch (Exception)
            {
                //Assume if we get an exception the standard driver is unable to communicate with the reader, so switch to the MCard API.
                OpenMemoryCardAPI();

                // Without a context, the caught exception is rethrown unchanged.
                if (mcardContext != IntPtr.Zero)
                {
                    MCardError status = MCardConnect(mcardContext, ConnectMode.FORCED_MODE, MemoryCardType.MCARDTYPE_AT24C16SC, out mcardHandle);

                    if (status == MCardError.MCARD_S_SUCCESS)
                        atr = Encoding.ASCII.GetBytes("AT24C16SC");
                    else
                        throw new SCMException(Properties.Resource.MCardConnectException, status);
                }
                else
                    throw;
            }

            return atr;
        }

        /// <summary>
        /// Tearing down the MCard handle and context here makes the next PowerOnCard decide again
        /// between the PC/SC path and the MCard path.
        /// </summary>
        public override void PowerOffCard()
        {
            CloseMemoryCard();
            CloseMemoryCardAPI();

            base.PowerOffCard();
        }

        /// <summary>
        /// The MCard query runs only when the base check finds no card and a context exists. A
        /// non-success status leaves the result false. If the native call throws, the SCMException
        /// carries MCARD_S_SUCCESS, because status has not been reassigned by then.
        /// </summary>
        public override bool CardPresent()
        {
            bool cardPresent = base.CardPresent();

            if (cardPresent == false && mcardContext != IntPtr.Zero)
            {
                MCardError status = MCardError.MCARD_S_SUCCESS;

                try
                {
                    ScardApplicationState state = ScardApplicationState.SCARD_STATE_UNKNOWN;

                    status = MCardWaitForCardState(mcardContext, ScardApplicationState.SCARD_STATE_EMPTY, ref state, 0);

                    //If the status for the reader memory card context retrieve was successful;
                    //assume this reader is connected to the SCM at24c16sc memory card.
                    if (status == MCardError.MCARD_S_SUCCESS)
                        cardPresent = ((state & ScardApplicationState.SCARD_STATE_PRESENT) == ScardApplicationState.SCARD_STATE_PRESENT);
                }
                catch
                {
                    throw new SCMException(Properties.Resource.MCardWaitForCardStateException, status);
                }
            }

            return cardPresent;
        }

        /// <summary>
        /// While an MCard context is open, the PC/SC wait is skipped. The method sleeps 100 ms and
        /// returns currentState unchanged, ignoring timeout, so a polling caller sees no change and
        /// makes about ten calls per second.
        /// </summary>
        public override ScardApplicationState GetStatus(ScardApplicationState currentState, int timeout)
        {
            if (mcardContext != IntPtr.Zero)
            {
                Thread.Sleep(100);
                return currentState;
            }
            else
                return base.GetStatus(currentState, timeout);
        }

        #endregion

        #region IMemoryCardReader Members

        /// <summary>
        /// The zone is truncated to a byte and the offset cast to unsigned, so an offset of -1
        /// becomes 0xFFFFFFFF. A negative byte count throws when the array is allocated, before any
        /// native call. The result is always as long as the request, whatever length is written
        /// back.
        /// </summary>
        public byte[] ReadMemory(int zone, int offset, int bytes)
        {
            if (mcardHandle == IntPtr.Zero)
                throw new SCMException(Properties.Resource.MemoryCardHandleNotSetException, MCardError.MCARD_E_INTERNAL_ERROR);

            byte[] buffer = new byte[bytes];
            UInt32 length = (UInt32)bytes;

            MCardError status = MCardReadMemory(mcardHandle, (byte)zone, (uint)offset, buffer, ref length);

            if (status != MCardError.MCARD_S_SUCCESS)
                throw new SCMException(Properties.Resource.MCardReadMemoryException, status);

            return buffer;
        }

        /// <summary>
        /// A copy of the slice is made only when dataOffset is positive and the slice fits;
        /// otherwise data itself is passed with dataLength as the count. For example, a 10-byte
        /// array with dataOffset 4 and dataLength 6 sends bytes 4 to 9, while dataOffset 0 sends
        /// data as it is.
        /// </summary>
        public void WriteMemory(int zone, int offset, byte[] data, int dataOffset, int dataLength)
        {
            if (mcardHandle == IntPtr.Zero)
                throw new SCMException(Properties.Resource.MemoryCardHandleNotSetException, MCardError.MCARD_E_INTERNAL_ERROR);

            UInt32 length = (UInt32)dataLength;

            //Write from the requested position within the data.
            byte[] buffer = data;
            if (data != null && dataOffset > 0 && dataLength >= 0 && dataOffset + dataLength <= data.Length)
            {
                buffer = new byte[dataLength];
                Array.Copy(data, dataOffset, buffer, 0, dataLength);
            }

            MCardError status = MCardWriteMemory(mcardHandle, (byte)zone, (uint)offset, buffer, ref length);

            if (status != MCardError.MCARD_S_SUCCESS)
                throw new SCMException(Properties.Resource.MCardWriteMemoryException, status);

        }

        #endregion
        #region Private instance methods

        /// <summary>
        /// Exceptions are swallowed, so Close and the finalizer still go on to shut down the
        /// context. If MCardDisconnect throws, the handle keeps its value, and its returned status
        /// is discarded.
        /// </summary>
        private void CloseMemoryCard()
        {
            try
            {
                if (mcardHandle != IntPtr.Zero)
                {
                    MCardError error = MCardDisconnect(mcardHandle, ScardCardDisposition.SCARD_UNPOWER_CARD);
                    mcardHandle = IntPtr.Zero;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// A non-success status still clears the field; only an exception from MCardShutdown leaves
        /// it set.
        /// </summary>
        private void CloseMemoryCardAPI()
        {
            try
            {
                if (this.mcardContext != IntPtr.Zero)
                {
                    MCardError error = MCardShutdown(mcardContext);
                    this.mcardContext = IntPtr.Zero;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Needs the base ResourceManagerHandle and Name to be valid. Any exception, such as a
        /// DllNotFoundException when the native library cannot be loaded, is swallowed and leaves
        /// mcardContext as it was.
        /// </summary>
        private void OpenMemoryCardAPI()
        {
            try
            {
                UInt32 DLLVersion;
                MCardInitialize(this.ResourceManagerHandle, this.Name, ref this.mcardContext, out DLLVersion);
            }
            catch
            {
            }
        }

        #endregion
    }
}
