using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Evsator.Commons.SmartCards.Interop;

namespace Evsator.Commons.SmartCards
{
    /// <summary>
    ///   Represents a connection to a Smart Card.
    /// </summary>
    internal class Card : ICard, IDisposable
    {
        #region Private Instance Fields

        /// <summary>
        ///   Smart Card handle.
        /// </summary>
        private IntPtr cardHandle;

        /// <summary>
        ///   Context handle.
        /// </summary>
        private readonly CardContext context;

        /// <summary>
        ///   Object disposed?
        /// </summary>
        private bool disposed;

        /// <summary>
        ///   Protocol used to communicate with Smart Card.
        /// </summary>
        private CardProtocols protocol;

        /// <summary>
        ///   Method used to share the Card with other applications.
        /// </summary>
        private CardShareTypes shareType;

        /// <summary>
        ///   The name of the reader associated to this card.
        /// </summary>
        private readonly string readerName;

        #endregion

        #region Private Static Fields

        /// <summary>
        ///   The Log4net Logger for this class.
        /// </summary>
        private static readonly log4net.ILog logger = log4net.LogManager.GetLogger("Evsator.Commons.SmartCards.Card");

        /// <summary>
        ///   The PIN verification control code per reader name (0 when the reader provides no pin pad).
        /// </summary>
        private static readonly Dictionary<string, int> readerControlCodes = new Dictionary<string, int>();

        #endregion

        /// <summary>
        /// The answer-to-reset of this card.
        /// </summary>
        public byte[] AnswerToReset
        {
            get { return GetAttributeHelper(SCardAttributes.SCARD_ATTR_ATR_STRING); }
        }

        /// <summary>
        /// <code>True</code> when the current card is a contact card, otherwise <code>false</code>.
        /// </summary>
        public bool UsingContactInterface
        {
            get
            {
                var atr = AnswerToReset;
                // Reads the answer-to-reset on every call, so each call asks the reader again. An
                // answer that starts 3B, has the high bit of its second byte set and continues 80
                // 01 counts as contactless; any other answer of at least four bytes counts as
                // contact.
                if (atr.Length >= 4 && atr[0] == 0x3B && (atr[1] & 0x80) == 0x80 && atr[2] == 0x80 && atr[3] == 0x01)
                {
                    // Contactless 
                    return false;
                }
                // An answer shorter than four bytes counts as neither kind, so this returns false.
                return atr.Length >= 4;
            }
        }

        /// <summary>
        /// The control code used to verify the pin on the reader's pin pad, as reported by the reader's feature list.
        /// Returns 0 when the reader does not provide a pin pad.
        /// <example>When calling VerifyPIN: SCardControl(hCard, (int)0x42000DB0, sendBuffer, (int)lSendLength, receiveBuffer, (int)receiveBufferLength, out lBytesReturned)</example>
        /// </summary>
        private int VerifyPinControlCode
        {
            get
            {
                // ProvidesPinPad runs first and fills the cache for this reader on its first call,
                // so the dictionary lookup after it finds an entry.
                return (ProvidesPinPad && readerControlCodes.ContainsKey(readerName) ? readerControlCodes[readerName] : 0);
            }
        }

        /// <summary>
        /// Query the reader to see if it provides a pin pad.
        /// </summary>
        public bool ProvidesPinPad
        {
            get
            {
                // The cache is static and keyed by reader name, so every Card on the same reader
                // shares one answer. A cached 0, including one saved after a failed query, means
                // the reader is not asked again for the life of the process.
                if (readerControlCodes.ContainsKey(readerName))
                {
                    return readerControlCodes[readerName] != 0;
                }
                
                // Leave state
                bool restore = false;
                // Share type and protocol are saved before any Reconnect, because Reconnect
                // overwrites both fields.
                CardShareTypes oldShareType = shareType;
                CardProtocols oldProtocol   = protocol;
                
                // Request the necessary parameters
                if (shareType != CardShareTypes.Exclusive || protocol != default(CardProtocols)) 
                {
                    Reconnect(CardShareTypes.Direct, CardProtocols.Optimal, SCardInitializationTypes.SCARD_LEAVE_CARD);
                    restore = true;
                }

                // The 1024-byte buffer limits how many feature entries can be read. A reply that
                // fills it is still parsed only if its length is a multiple of 6.
                byte[] receiveBuffer = new byte[1024];

                UInt32 bytesReturned;
                var returnCode = (SCardReturnCodes) SCardLibrary.SCardControl(cardHandle,
                                               SCardControlCodes.IOCTL_GET_FEATURE_REQUEST,
                                               null,
                                               0,
                                               receiveBuffer,
                                               (UInt32)receiveBuffer.Length,
                                               out bytesReturned);

                if (Logger.IsDebugEnabled)
                {
                    Logger.DebugFormat("SCardControl():");
                    Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                    Logger.DebugFormat(" - Control code ......... : {0}", SCardControlCodes.IOCTL_GET_FEATURE_REQUEST);
                    Logger.DebugFormat(" - Input buffer ......... : {0}", "null");
                    Logger.DebugFormat(" - Input buffer size .... : {0}", 0);
                    Logger.DebugFormat(" - Receive buf .......... : {0}", Utilities.ToHexString(receiveBuffer));
                    Logger.DebugFormat(" - Receive buf size ..... : {0}", receiveBuffer.Length);
                    Logger.DebugFormat(" - Receive buf length ... : {0}", bytesReturned);
                    Logger.DebugFormat(" - Return code .......... : {0}", returnCode);
                }

                // Set the result and save the value (under the assumption that a reader 
                // cannot change from a pinpad-less to a pinpad-having environment)
                bool providesPinpad = false;
                int controlCode = 0;
                // The reply is parsed only when it is a whole number of 6-byte entries. Any other
                // length, or a failed call, leaves controlCode at 0, and that 0 is cached as "no
                // pin pad".
                if (returnCode == SCardReturnCodes.SCARD_S_SUCCESS && (bytesReturned % 6) == 0)
                {
                    // The loop stops at the first matching entry, so later entries with the same
                    // tag are ignored.
                    for (int i = 0; i < bytesReturned; i += 6)
                    {
                        // In each 6-byte entry, byte i is the tag and bytes i+2..i+5 hold the
                        // control code with the most significant byte first. Byte i+1 is not read.
                        // The bytes are reversed because BitConverter reads little-endian on these
                        // platforms. For example, 06 04 42 00 0D B0 gives 0x42000DB0.
                        int iReceiveBuffer = BitConverter.ToInt32(new [] {receiveBuffer[i + 5], receiveBuffer[i + 4], receiveBuffer[i + 3], receiveBuffer[i + 2]}, 0);
                        // An entry with tag 0x06 and a code of 0 does not count as a pin pad.
                        if (receiveBuffer[i] == 0x06 && iReceiveBuffer != 0)
                        {
                            providesPinpad = true;
                            controlCode = iReceiveBuffer;
                            break;
                        }
                    }
                }

                // The result is saved before the old state is restored, so the cache is filled
                // even if restoring the connection throws.
                readerControlCodes[readerName] = controlCode;

                // Restore the old state
                if (restore)
                {
                    // Restores the saved share type and requests the saved protocol. The protocol
                    // recorded afterwards is the one the reader actually grants.
                    Reconnect(oldShareType, oldProtocol, SCardInitializationTypes.SCARD_LEAVE_CARD);
                }

                return providesPinpad;
            }
        }

        /// <summary>
        /// Verifies the Holder's pin code on the reader's pin pad.
        /// <para>It is NOT possible to specify a timeout for the verification operation.</para>
        /// </summary>
        /// <returns>An integer value that can have the following meaning:</returns>
        /// <returns><list type="bullet">
        ///  <item><description>-1 = Successful verification</description></item>
        ///  <item><description>-2 = User timeout</description></item>
        ///  <item><description> 0 = Pin blocked</description></item>
        ///  <item><description> 1+ = Pin not verified but there are tries left</description></item>
        /// </list></returns>
        /// <throws>CardException</throws>
        public int VerifyPin(bool byteMarker)
        {
            byte[] sendBuffer;

            // Prepare the command header.
            using (var stream = new MemoryStream())
            {
                // The command is built from fixed bytes in this exact order and sent to the reader
                // unchanged. Only the MsgIndex byte depends on byteMarker, so a change to any byte
                // or to the order changes what the reader is asked to do.
                stream.WriteByte(0x00);             // Length = 0
                stream.WriteByte(0x00);             // MSB Timeout (it is not a field in the encryption reader)
                stream.WriteByte(0x82);             // SYST (byte 1 = 1000 0000b, byte 2 = 0000 1000b)
                stream.WriteByte(0x08);             // LSB Timeout (it is not a field in the encryption reader)
                stream.WriteByte(0x00);             // Length of problem string (MSB) (it is not a field in the encryption reader)
                stream.WriteByte(0x08);             // Length of problem string (LSB) (it is not a field in the encryption reader)
                stream.WriteByte(0x04);             // FmtString.wPINBlockSring (MSB) (it is not a field in the encryption reader)
                stream.WriteByte(0x02);             // FmtString.wPINBlockSring (LSB) (it is not a field in the encryption reader)
                stream.WriteByte(0x01);             // FmtString.wPINLengthPos (it is not a field in the encryption reader)
                stream.WriteByte(0x04);             // FmtString.wPINMaxExtraDigit (it is not a field in the encryption reader)
                stream.WriteByte(0x09);             // EntryValidationCondition (it is not a field in the encryption reader)
                stream.WriteByte(0x00);             // EntryValidationCondition
                stream.WriteByte(0x00);             // EntryValidationCondition
                stream.WriteByte(0x00);             // EntryValidationCondition
                stream.WriteByte(0x00);             // EntryValidationCondition
                stream.WriteByte(0x0D);             // NumberMessages
                stream.WriteByte(0x00);             // NumberMessages
                stream.WriteByte(0x00);             // NumberMessages
                stream.WriteByte(0x00);             // NumberMessages
                stream.WriteByte(0x00);             // NumberMessages
                stream.WriteByte(0x20);             // LanguageId (MSB) (it is not a field in the encryption reader) 
                stream.WriteByte(0x00);             // LanguageId (LSB)
                stream.WriteByte(byteMarker ? (byte)0x80 : (byte)0x00);             // MsgIndex
                stream.WriteByte(0x08);             // TeoPrologue
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                stream.WriteByte(0xFF);
                sendBuffer = stream.ToArray();
            }

            // The reply is expected to fit in 32 bytes; only the first bytesReturned bytes are
            // treated as valid.
            var receiveBuffer = new byte[32];
            // When the reader has no pin pad, this is 0 and the call is still made with control
            // code 0.
            uint controlCode  = (uint) VerifyPinControlCode;

            uint bytesReturned;
            var returnCode = (SCardReturnCodes) SCardLibrary.SCardControl(cardHandle,
                                                           (SCardControlCodes)controlCode,
                                                           sendBuffer,
                                                           (uint)sendBuffer.Length,
                                                           receiveBuffer,
                                                           (uint)receiveBuffer.Length,
                                                           out bytesReturned);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardControl():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Control code ......... : {0}", controlCode);
                Logger.DebugFormat(" - Input buffer ......... : {0}", Utilities.ToHexString(sendBuffer));
                Logger.DebugFormat(" - Input buffer size .... : {0}", sendBuffer.Length);
                Logger.DebugFormat(" - Receive buf .......... : {0}", Utilities.ToHexString(receiveBuffer));
                Logger.DebugFormat(" - Receive buf size ..... : {0}", receiveBuffer.Length);
                Logger.DebugFormat(" - Receive buf length ... : {0}", bytesReturned);
                Logger.DebugFormat(" - Return code .......... : {0}", returnCode);
            }

            if (returnCode == SCardReturnCodes.SCARD_S_SUCCESS)
            {
                // copy the result to ensure that the valid bytes are used when processed
                var data = new byte[bytesReturned];
                Array.Copy(receiveBuffer, data, data.Length);

                // wrap into an ApduResponse to provide defined return codes based on the sw bytes                    
                var response = new ApduResponse(data);
                // The outcomes are checked in order: success returns -1, a failed authentication
                // returns the remaining tries, and only after those is the reply tested for the
                // timeout bytes 64 01.
                if (response.IsSuccess)
                {
                    return -1;
                }
                if (response.ReturnCode == ApduReturnCodes.AUTHENTICATION_FAILED)
                {
                    return (int)response.RemainingTries;
                }
                // Reads the first two bytes of the reply, so this check relies on the reply
                // holding at least two bytes.
                if (data[0] == 0x64 && data[1] == 0x01)
                {
                    return -2;
                }
                // The reader answered, but with a status that is neither success, failed
                // authentication nor timeout.
                throw new CardException("Failed to perform PIN verification: " + response.ReturnCode);
            }
            // The SCardControl call itself failed, so there is no card status to report.
            throw new CardException("Failed to perform PIN verification: " + returnCode);
        }

        /// <summary>
        ///   Context instance.
        /// </summary>
        public ICardContext Context
        {
            get { return context; }
        }

        /// <summary>
        ///   Handle referring to Smart Card connection.
        /// </summary>
        public IntPtr Handle
        {
            get { return cardHandle; }
        }

        /// <summary>
        /// Gets the Log4net Logger for this class. 
        /// </summary>
        private static log4net.ILog Logger
        {
            get { return logger; }
        }

        #region Internal Properties

        /// <summary>
        ///   Protocol used to communicate with Smart Card.
        /// </summary>
        public CardProtocols Protocol
        {
            get { return protocol; }
        }

        /// <summary>
        ///   Method used to share the Card with other applications.
        /// </summary>
        public CardShareTypes ShareType
        {
            get { return shareType; }
        }

        #endregion

        #region Constructor

        /// <summary>
        ///   Instantiates a Smart Card object.
        /// </summary>
        /// <param name="context">
        ///   Resource Manager Context.
        /// </param>
        /// <param name="readerName">
        ///   Reader name.
        /// </param>
        /// <param name="shareType">
        ///   Method used to share the Card with other applications.
        /// </param>
        /// <param name="protocol">
        ///   Protocol with which to connect to Smart Card.
        /// </param>
        public Card(CardContext context, string readerName, CardShareTypes shareType, CardProtocols protocol)
        {
            SCardProtocols activeProtocol;

            // The handle is written straight into the field. If the connect fails, this
            // constructor throws before the context is stored or the card is registered.
            SCardReturnCodes returnCode = SCardLibrary.SCardConnect(context.Handle,
                                                    readerName,
                                                    (SCardShareTypes)shareType,
                                                    (SCardProtocols)protocol,
                                                    out cardHandle,
                                                    out activeProtocol);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardConnect():");
                Logger.DebugFormat(" - Active Protocol ....... : {0}", activeProtocol);
                Logger.DebugFormat(" - Card Handle ........... : {0}", cardHandle);
                Logger.DebugFormat(" - Context Handle ........ : {0}", context.Handle);
                Logger.DebugFormat(" - Reader Name ........... : {0}", readerName);
                Logger.DebugFormat(" - Requested Protocol .... : {0}", protocol);
                Logger.DebugFormat(" - Return Code ........... : {0}", returnCode);
                Logger.DebugFormat(" - Share Type ............ : {0}", shareType);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardContextException("Could not connect to the Smart Card.", returnCode);
            }

            this.context   = context;
            this.shareType = shareType;
            this.protocol  = (CardProtocols) activeProtocol;
            this.readerName= readerName;
            // Registers the card only after a successful connect. Dispose unregisters it.
            context.AddCard(this);
        }

        #endregion

        /// <summary>
        ///   Destructor called by Garbage Collector.
        /// </summary>
        ~Card()
        {
            // Called from the finalizer with disposing false. It still disconnects the card and
            // removes it from the context.
            Dispose(false);
        }

        #region Public Methods

        /// <summary>
        ///   Begins an exclusive transaction with a Smart Card.
        /// </summary>
        public void BeginTransaction()
        {
            SCardReturnCodes returnCode = SCardLibrary.SCardBeginTransaction(cardHandle);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardBeginTransaction():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Failed to begin transaction.", returnCode);
            }
        }

        /// <summary>
        ///   Cancels all pending blocking requests on a Smart Card.
        /// </summary>
        public void CancelTransaction()
        {
            SCardReturnCodes returnCode = SCardLibrary.SCardCancelTransaction(cardHandle);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardCancelTransaction():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Could not cancel pending transaction.", returnCode);
            }
        }

        /// <summary>
        ///   Disconnects from a Smart Card by ending a previous Connect and
        ///   resetting the handle.
        /// </summary>
        /// <param name="disposition">
        ///   Action to take on the Smart Card upon disconnect.
        /// </param>
        public void Disconnect(CardDispositions disposition)
        {
            SCardReturnCodes returnCode = SCardLibrary.SCardDisconnect(cardHandle, (SCardDispositions)disposition);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardDisconnect():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Disposition .......... : {0}", disposition);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Unable to disconnect from Smart Card.", returnCode);
            }
        }

        /// <summary>
        ///   Releases all resources used by the Smart Card.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        ///   Disposes of the object.
        /// </summary>
        /// <param name="disposing">
        ///   <code lang="cs">true</code> if the object is being disposed by the
        ///   user or not.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // The disposed flag makes repeated Dispose calls do nothing after the first.
            if (!disposed)
            {
                if (cardHandle != IntPtr.Zero)
                {
                    try
                    {
                        // A failed disconnect is logged and ignored, so Dispose never throws a
                        // CardException, and the handle is cleared either way.
                        Disconnect(CardDispositions.Unpower);
                    }
                    catch (CardException x)
                    {
                        if (Logger.IsDebugEnabled)
                        {
                            Logger.DebugFormat("Ignored exception: {0}, ReturnCode: {1}", x.Message, x.ReturnCode);
                        }
                    }

                    // The handle is cleared so that later calls cannot reuse a released
                    // connection.
                    cardHandle = IntPtr.Zero;
                }
                
                if (context != null)
                {
                    context.RemoveCard(this);
                }

                protocol = default(CardProtocols);

                disposed = true;
            }
        }

        /// <summary>
        ///   Ends a transaction with a Smart Card.
        /// </summary>
        /// <param name="disposition">
        ///   Action to take on Smart Card at end of transaction.
        /// </param>
        public void EndTransaction(CardDispositions disposition)
        {
            SCardReturnCodes returnCode = SCardLibrary.SCardEndTransaction(cardHandle, (SCardDispositions)disposition);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardEndTransaction():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Disposition .......... : {0}", disposition);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Unable to end transaction with Smart Card.", returnCode);
            }
        }

        /// <summary>
        /// Reads a card attribute in two steps: the first call asks only for its size, the second
        /// reads the value.
        /// </summary>
        protected byte[] GetAttributeHelper(SCardAttributes attribute)
        {
            // Figure out size of buffer.
            uint size = 0;
            // The return code of the size query is ignored; a size of 0 falls back to 255.
            SCardLibrary.SCardGetAttrib(cardHandle, attribute, null, ref size);
            if (size == 0)
            {
                size = 255;
            }

            // The array keeps its allocated length even when the second call reports a smaller
            // size, so callers such as AnswerToReset may receive trailing zero bytes.
            var value = new byte[size];

            // Get attribute.
            SCardReturnCodes returnCode = SCardLibrary.SCardGetAttrib(cardHandle, attribute, value, ref size);

            if (Logger.IsDebugEnabled)
            {
                var ascii = new System.Text.StringBuilder();
                for (uint i = 0; i < value.Length; ++i)
                {
                    // Each byte is logged as a number, and printable ASCII bytes are also shown as
                    // characters; space and control bytes appear only as numbers.
                    ascii.Append(ascii.Length > 0 ? ", " : "").Append(value[i]);
                    if (value[i] > 32 && value[i] < 127)
                    {
                        ascii.Append(' ').Append('\'').Append((char) value[i]).Append('\'');
                    }
                }
                Logger.DebugFormat("SCardGetAttrib():");
                Logger.DebugFormat(" - Attribute ............ : {0}", attribute);
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Value ................ : {0}", ascii);
                Logger.DebugFormat(" - Value (hex) .......... : {0}", Utilities.ToHexString(value));
                Logger.DebugFormat(" - Value Length ......... : {0}", size);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Unable to get attribute from Smart Card.", returnCode);
            }

            return value;
        }

        /// <summary>
        ///   Reestablishes a connection to a Smart Card over a specified reader
        ///   that was previously connected to using Connect.
        /// </summary>
        /// <param name="newShareType">
        ///   Method used to share the Card with other applications.
        /// </param>
        /// <param name="newProtocol">
        ///   Protocol with which to conect to Smart Card.
        /// </param>
        public void Reconnect(CardShareTypes newShareType, CardProtocols newProtocol)
        {
            Reconnect(newShareType, newProtocol, SCardInitializationTypes.SCARD_UNPOWER_CARD);
        }

        /// <summary>
        ///   Reestablishes the connection, applying the given initialization to the card.
        /// </summary>
        private void Reconnect(CardShareTypes newShareType, CardProtocols newProtocol, SCardInitializationTypes initialization)
        {
            SCardProtocols activeProtocol;
            // The card is handled as the initialization asks, whatever share type is asked for.
            SCardReturnCodes returnCode = SCardLibrary.SCardReconnect(cardHandle,
                                                      (SCardShareTypes) newShareType,
                                                      (SCardProtocols) newProtocol,
                                                      initialization,
                                                      out activeProtocol);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardReconnect():");
                Logger.DebugFormat(" - Active Protocol ...... : {0}", activeProtocol);
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - Preferred Protocol ... : {0}", newProtocol);
                Logger.DebugFormat(" - Share Type ........... : {0}", newShareType);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            // The share type and protocol fields change only after a successful reconnect, so a
            // failure leaves them as they were.
            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Smart Card could not be reconnected.", returnCode);
            }

            // Stores the protocol the reader granted, which may differ from the one requested, for
            // example when Optimal is requested.
            protocol = (CardProtocols) activeProtocol;
            shareType = newShareType;
        }

        /// <summary>
        ///   Sends an APDU to the connected card and returns the response.
        /// </summary>
        /// <param name="parameters">
        ///   Command to be transmitted and size of the receive buffer.
        /// </param>
        public TransmitResult Transmit(TransmitParameters parameters)
        {
            SCardIORequest ioRequest = default(SCardIORequest);
            // The request header uses the protocol currently stored for this connection. After
            // Reconnect or Dispose changes that protocol, later transmits use the new one.
            ioRequest.dwProtocol   = (SCardProtocols) protocol;
            // The PCI length must be the marshalled size of the structure; the library uses it to
            // read the header.
            ioRequest.cbPciLength  = (uint) Marshal.SizeOf(ioRequest);

            SCardIORequest ioReceive = default(SCardIORequest);
            ioReceive.dwProtocol  = ioRequest.dwProtocol;
            ioReceive.cbPciLength = ioRequest.cbPciLength;

            // receiveBufferSize goes in as the buffer capacity and comes back as the number of
            // bytes the card returned.
            uint receiveBufferSize = parameters.BufferSize;
            byte[] receiveBufferRef = new byte[receiveBufferSize];

            //apdu buffer

            byte[] sendBufferRef = parameters.Command;

            SCardReturnCodes returnCode = SCardLibrary.SCardTransmit(cardHandle,
                                                     ref ioRequest,
                                                     sendBufferRef,
                                                     (uint) sendBufferRef.Length,
                                                     ref ioReceive,
                                                     receiveBufferRef,
                                                     ref receiveBufferSize);

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("SCardTransmit():");
                Logger.DebugFormat(" - Card Handle .......... : {0}", cardHandle);
                Logger.DebugFormat(" - IO Protocol .......... : {0}", ioRequest.dwProtocol);
                Logger.DebugFormat(" - IO Protocol Length ... : {0}", ioRequest.cbPciLength);
                Logger.DebugFormat(" - Apdu ................. : {0}", Utilities.ToHexString(sendBufferRef));
                Logger.DebugFormat(" - Apdu Length .......... : {0}", sendBufferRef.Length);
                Logger.DebugFormat(" - Actual Protocol ...... : {0}", ioReceive.dwProtocol);
                Logger.DebugFormat(" - Actual Protocol Length : {0}", ioReceive.cbPciLength);
                Logger.DebugFormat(" - Recv Buffer .......... : {0}", Utilities.ToHexString(receiveBufferRef));
                Logger.DebugFormat(" - Recv Buffer Length ... : {0}", receiveBufferSize);
                Logger.DebugFormat(" - Return Code .......... : {0}", returnCode);
            }

            if (returnCode != SCardReturnCodes.SCARD_S_SUCCESS)
            {
                throw new CardException("Failed to perform SCardTransmit.", returnCode);
            }

            // The reply is trimmed to the bytes actually returned, so ApduResponse never sees zero
            // padding. For example, a 258-byte buffer with a 2-byte reply gives a 2-byte array.
            if (receiveBufferSize < receiveBufferRef.Length)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.DebugFormat("Truncating receive buffer to {0} bytes.", receiveBufferSize);
                }

                byte[] trunc = new byte[receiveBufferSize];
                Array.Copy(receiveBufferRef, trunc, (int)receiveBufferSize);
                receiveBufferRef = trunc;
            }

            // The returned length is the count reported by the library, which matches the trimmed
            // array.
            return new TransmitResult(new ApduResponse(receiveBufferRef), receiveBufferSize);
        }

        #endregion
    }
}
