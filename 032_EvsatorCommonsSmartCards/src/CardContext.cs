/*
 * Wraps a PC/SC resource manager context. The constructor opens a native context handle and starts
 * a background thread that runs PollForCardEvents, which lists readers, blocks in PollOnce on
 * SCardGetStatusChange, and raises CardInserted or CardRemoved when a reader's state changes.
 * GetCardReaderNames runs from that thread and from the Readers property, and it adds reader names
 * to the shared cardPresent map, which PollOnce reads and updates under a lock on that map. Cards
 * attach through AddCard and RemoveCard under a lock on the context itself. Dispose(true) disposes
 * the attached cards, cancels the pending wait and releases the handle, and the zeroed handle then
 * ends the polling loop.
 */
using System;
using System.Threading;
using System.Collections.Generic;

using Evsator.Commons.SmartCards.Interop;

namespace Evsator.Commons.SmartCards {

    internal class CardContext: ICardContext {

        private static readonly log4net.ILog logger = log4net.LogManager.GetLogger("Evsator.Commons.SmartCards.CardContext");

        /// <summary>
        /// Native context handle. It is zero once released, and the polling loop stops when it sees
        /// zero.
        /// </summary>
        private nint contextHandle;
        private bool disposed;
        /// <summary>
        /// Cards attached to this context. Dispose(true) empties this list by disposing each card.
        /// </summary>
        private readonly List<ICard> cards = new List<ICard>();
        private readonly CardScopes scope;
        /// <summary>
        /// Last known card presence for each reader name. The polling thread and callers of Readers
        /// both use it, so every access locks on it.
        /// </summary>
        private readonly Dictionary<string, bool> cardPresent = new Dictionary<string, bool>();
        /// <summary>
        /// Signalled while a polling loop runs, so a second call of PollForCardEvents returns at
        /// once instead of starting another loop.
        /// </summary>
        private readonly ManualResetEvent polling = new ManualResetEvent(false);

        /// <summary>
        /// Raised from PollOnce, so handlers run on the polling thread, not on the thread that
        /// created the context.
        /// </summary>
        public event EventHandler<CardEventArgs> CardInserted;
        public event EventHandler<CardEventArgs> CardRemoved;

        /// <summary>
        /// Throws CardContextException with the native return code if no context can be made, and
        /// in that case no polling thread starts. CardScopes values are cast straight to
        /// SCardScopes, so the two enums must keep equal values.
        /// </summary>
        public CardContext(CardScopes scope) {
            SCardReturnCodes rc = SCardLibrary.SCardEstablishContext((SCardScopes) scope, IntPtr.Zero, IntPtr.Zero, out this.contextHandle);
            if (Logger.IsDebugEnabled) {
                Logger.DebugFormat("SCardEstablishContext():");
                Logger.DebugFormat(" - Context Handle ........ : {0}", this.contextHandle);
                Logger.DebugFormat(" - Scope ................. : {0}", scope);
                Logger.DebugFormat(" - Return Code ........... : {0}", rc);
            }
            if (rc != SCardReturnCodes.SCARD_S_SUCCESS) {
                throw new CardContextException("A new contextHandle could not be established.", rc);
            }
            this.scope = scope;

            // A background thread does not keep the process alive. This one ends when the handle
            // is zero or the wait returns a code the loop does not accept.
            Thread thread = new Thread(new ThreadStart(PollForCardEvents));
            thread.IsBackground = true;
            thread.Start();
        }

        /// <summary>
        /// The finalizer passes false, so attached cards are left alone and only the native context
        /// is cancelled and released.
        /// </summary>
        ~CardContext() {
            this.Dispose(false);
        }

        /// <summary>
        /// Duplicates are rejected, so each card appears in cards at most once, and the single
        /// Remove in RemoveCard takes it out fully.
        /// </summary>
        internal void AddCard(ICard card) {
            if (card == null) {
                throw new ArgumentNullException("card");
            }
            if (this.cards.Contains(card)) {
                throw new ArgumentException("The specified card is already managed by the context.");
            }
            lock (this) {
                this.cards.Add(card);
            }
        }

        /// <summary>
        /// Ends a blocking SCardGetStatusChange on this context. Because the context stays valid,
        /// the polling loop gets SCARD_E_CANCELLED and simply waits again. A failed cancel throws
        /// CardContextException with the return code.
        /// </summary>
        public void Cancel() {
            SCardReturnCodes rc = SCardLibrary.SCardCancel(this.contextHandle);
            if (Logger.IsDebugEnabled) {
                Logger.DebugFormat("SCardCancel():");
                Logger.DebugFormat(" - Context Handle ........ : {0}", contextHandle);
                Logger.DebugFormat(" - Return Code ........... : {0}", rc);
            }
            if (rc != SCardReturnCodes.SCARD_S_SUCCESS) {
                throw new CardContextException("Smart card operations could not be cancelled.", rc);
            }
        }

        /// <summary>
        /// Each call builds a new Card bound to this context and does not reuse an existing
        /// connection to the same reader.
        /// </summary>
        public ICard Connect(string readerName, CardShareTypes shareType, CardProtocols protocol) {
            return new Card(this, readerName, shareType, protocol);
        }

        public void Dispose() {
            this.Dispose(true);
        }

        /// <summary>
        /// Locks on the context and checks the disposed flag, so repeated or concurrent calls
        /// release the handle only once.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            lock (this) {
                if (!this.disposed) {
                    if (disposing) {
                        // The loop ends only when disposing a card takes it out of cards, as
                        // RemoveCard does. It re-reads cards[0] after each dispose.
                        while (this.cards.Count != 0) {
                            this.cards[0].Dispose();
                        }
                    }
                    if (this.contextHandle != IntPtr.Zero) {
                        // Cancelling first lets a SCardGetStatusChange that is blocked on the
                        // polling thread return before the context is released.
                        SCardReturnCodes rc = SCardLibrary.SCardCancel(this.contextHandle);
                        if (Logger.IsDebugEnabled) {
                            Logger.DebugFormat("SCardCancel():");
                            Logger.DebugFormat(" - Context Handle ........ : {0}", contextHandle);
                            Logger.DebugFormat(" - Return Code ........... : {0}", rc);
                        }
                        rc = SCardLibrary.SCardReleaseContext(this.contextHandle);
                        if (Logger.IsDebugEnabled) {
                            Logger.DebugFormat("SCardReleaseContext():");
                            Logger.DebugFormat(" - Context Handle ........ : {0}", contextHandle);
                            Logger.DebugFormat(" - Return Code ........... : {0}", rc);
                        }
                        // A failed release is only logged, so Dispose does not throw for it, and
                        // the handle is zeroed either way.
                        if (rc != SCardReturnCodes.SCARD_S_SUCCESS) {
                            Logger.ErrorFormat("Could not release Smart Card Context {0}.", this.contextHandle);
                        }
                        this.contextHandle = IntPtr.Zero;
                    }
                    this.disposed = true;
                }
            }
        }

        /// <summary>
        /// Calls SCardListReaders in two passes. The first pass uses a null buffer to learn the
        /// needed length in chars, and the second allocates that many chars and fills them. The
        /// result is a multi-string: for example, readers A and B give "A\0B\0\0" with length 5.
        /// Any result other than success yields an empty list.
        /// </summary>
        protected IList<string> GetCardReaderNames() {

            uint length = 0;
            char[] buffer = new char[length];
            SCardReturnCodes rc = SCardReturnCodes.ERROR_INSUFFICIENT_BUFFER;
            // On pass 0 the length is 0, so the call gets null. On pass 1 the length differs from
            // the empty buffer's, so the buffer is reallocated to the reported size.
            for (int i = 0; i < 2; i++) {
                if (length != buffer.Length) {
                    buffer = new char[length];
                }
                rc = SCardLibrary.SCardListReaders(this.contextHandle, null, buffer.Length == 0 ? null : buffer, out length);
                if (Logger.IsDebugEnabled) {
                    string value = "";
                    // This is just debug
                    for (int j = 0; j < buffer.Length; j++) {
                        // Reads one null-terminated name starting at j. For "A\0B\0\0" it appends
                        // "A;", then "B;", and stops at the empty name at index 4.
                        int k = j;
                        if (buffer[k++] != 0) {
                            do {
                                if (buffer[k++] == 0) {
                                    value = value + new string(buffer, j, (k - j) - 1) + ";";
                                    j = k - 1;
                                    break;
                                }
                            }
                            while (k < buffer.Length);
                        }
                        else {
                            break;
                        }
                    }
                    Logger.DebugFormat("SCardListReaders():");
                    Logger.DebugFormat(" - Buffer ................ : {0}", value);
                    Logger.DebugFormat(" - Buffer Length ......... : {0}", length);
                    Logger.DebugFormat(" - Context Handle ........ : {0}", this.contextHandle);
                    Logger.DebugFormat(" - Return Code ........... : {0}", rc);
                }
            }
            List<string> readerNames = new List<string>();

            if (rc == SCardReturnCodes.SCARD_S_SUCCESS) {
                string response = new string(buffer);
                // new char[1] holds a single '\0', so "A\0B\0\0" splits into "A", "B", "", "". The
                // empty pieces are skipped below.
                string[] names = response.Split(new char[1]);
                for (int i = 0; i < names.Length; i++) {
                    if (names[i] != string.Empty) {
                        readerNames.Add(names[i]);
                        // Every reader seen gets an entry that starts as "no card", so the indexer
                        // lookups in PollOnce never miss. The monitor thread and a caller of Readers
                        // both come here, so the entry is added under a lock.
                        lock (this.cardPresent) {
                            // Existing entries are left untouched, so a reader's recorded presence
                            // survives repeated listings.
                            if (!this.cardPresent.ContainsKey(names[i])) {
                                try {
                                    this.cardPresent[names[i]] = false;
                                }
                                catch (NullReferenceException) {
                                    System.Threading.Thread.Sleep(50);
                                    this.cardPresent[names[i]] = false;
                                }
                            }
                        }
                    }
                }
            }
            return readerNames;
        }

        /// <summary>
        /// Handlers run synchronously, so PollOnce does not look at the next reader until they
        /// return.
        /// </summary>
        protected void OnCardInserted(CardEventArgs e) {
            if (Logger.IsDebugEnabled) {
                Logger.Debug("Raising CardInserted event.");
            }
            if (CardInserted != null) {
                CardInserted(this, e);
            }
        }

        protected void OnCardRemoved(CardEventArgs e) {
            if (Logger.IsDebugEnabled) {
                Logger.Debug("Raising CardRemoved event.");
            }
            if (CardRemoved != null) {
                CardRemoved(this, e);
            }
        }

        /// <summary>
        /// Runs one loop per context, and a non-zero handle keeps it going. Each pass re-lists
        /// readers, rebuilds the state array if the count changed, then blocks in PollOnce. The
        /// finally block resets polling so a later call can start a fresh loop.
        /// </summary>
        protected void PollForCardEvents() {
            SCardReaderState[] readers = new SCardReaderState[0];
            if (Logger.IsDebugEnabled) {
                Logger.Debug("Beginning Smart Card Context event loop.");
            }
            if (this.polling.WaitOne(0, false)) {
                Logger.Debug("Already polling for events.");
                return;
            }
            this.polling.Set();
            try {
                while (this.contextHandle != IntPtr.Zero) {
                    IList<string> names = GetCardReaderNames();

                    // A new array is built only when the reader count changes. Names still present
                    // keep their dwCurrentState. New names start UNAWARE, so the next wait reports
                    // their current state instead of waiting for a change.
                    if (readers.Length != names.Count) {
                        SCardReaderState[] states2 = new SCardReaderState[names.Count];
                        for (int i = 0; i < names.Count; i++) {
                            states2[i] = new SCardReaderState();
                            // cbAtr matches the 36-byte rgbAtr buffer passed to the native call.
                            states2[i].cbAtr = 36;
                            states2[i].dwCurrentState = SCardReaderStates.SCARD_STATE_UNAWARE;
                            states2[i].dwEventState = SCardReaderStates.SCARD_STATE_UNAWARE;
                            states2[i].pvUserData = IntPtr.Zero;
                            states2[i].rgbAtr = new byte[36];
                            states2[i].szReader = names[i];
                            for (int j = 0; j < readers.Length; j++) {
                                if (readers[j].szReader == states2[i].szReader) {
                                    states2[i].dwCurrentState = readers[j].dwCurrentState;
                                }
                            }
                        }
                        readers = states2;
                    }

                    SCardReturnCodes code = this.PollOnce(readers);
                    // Cancelled on a context that is no longer valid means it was disposed, so the
                    // loop exits. On a context that is still valid, Cancel only ended this wait.
                    if ((code == SCardReturnCodes.SCARD_E_CANCELLED) && !this.IsValid) {
                        return;
                    }
                    // Any result other than success, cancelled, no readers, timeout or unknown
                    // reader ends the loop for good.
                    if (((code != SCardReturnCodes.SCARD_S_SUCCESS) && (code != SCardReturnCodes.SCARD_E_CANCELLED) && (code != SCardReturnCodes.SCARD_E_NO_READERS_AVAILABLE)) && ((code != SCardReturnCodes.SCARD_E_TIMEOUT) && (code != SCardReturnCodes.SCARD_E_UNKNOWN_READER))) {
                        return;
                    }
                    // The 250 ms pause keeps the loop from re-listing readers without a break
                    // while none exist.
                    if ((code == SCardReturnCodes.SCARD_E_NO_READERS_AVAILABLE) || (readers.Length == 0)) {
                        Thread.Sleep(250);
                    }
                }
            }
            finally {
                Logger.Debug("Ending Smart Card Context event loop.");
                this.polling.Reset();
            }
        }

        /// <summary>
        /// Waits with a timeout of uint.MaxValue, the PC/SC infinite wait, until some reader
        /// changes or the context is cancelled. Any non-success code is returned unchanged and no
        /// events are raised.
        /// </summary>
        protected SCardReturnCodes PollOnce(SCardReaderState[] readers) {
            SCardReturnCodes rc = SCardLibrary.SCardGetStatusChange(this.contextHandle, uint.MaxValue, readers, (uint) readers.Length);
            if (Logger.IsDebugEnabled) {
                Logger.DebugFormat("SCardGetStatusChange():");
                Logger.DebugFormat(" - Context Handle ........ : {0}", this.contextHandle);
                Logger.DebugFormat(" - Reader State Count .... : {0}", readers.Length);
                Logger.DebugFormat(" - Return Code ........... : {0}", rc);
            }
            if (rc != SCardReturnCodes.SCARD_S_SUCCESS) {
                return rc;
            }
            for (int i = 0; i < readers.Length; i++) {
                if (Logger.IsDebugEnabled) {
                    Logger.DebugFormat("Reader state ({0}): event={1}, current={2}", new object[]
                        { readers[i].szReader, readers[i].dwEventState, readers[i].dwCurrentState });
                }
                // Copying the event state into the current state makes the next call wait for a
                // change beyond the one just seen.
                readers[i].dwCurrentState = readers[i].dwEventState;
                // A caller of Readers may add another reader's entry at the same time, so each
                // lookup and write of the reader's entry is made under the same lock.
                bool present;
                lock (this.cardPresent) {
                    present = this.cardPresent[readers[i].szReader];
                }
                // When CHANGED and PRESENT are both set and the map says no card, CardInserted is
                // raised once. A repeated report while the map is already true raises nothing.
                if (((readers[i].dwEventState & (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_PRESENT)) == (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_PRESENT)) && !present) {
                    present = true;
                    lock (this.cardPresent) {
                        this.cardPresent[readers[i].szReader] = present;
                    }
                    this.OnCardInserted(new CardEventArgs(readers[i].szReader));
                }
                if (((readers[i].dwEventState & (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_EMPTY)) == (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_EMPTY)) && present) {
                    present = false;
                    lock (this.cardPresent) {
                        this.cardPresent[readers[i].szReader] = present;
                    }
                    this.OnCardRemoved(new CardEventArgs(readers[i].szReader));
                }
                // An UNKNOWN state with CHANGED is handled like an empty reader: a card recorded
                // as present is reported removed.
                if (((readers[i].dwEventState & (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_UNKNOWN)) == (SCardReaderStates.SCARD_STATE_CHANGED 
                    | SCardReaderStates.SCARD_STATE_UNKNOWN)) && present) {
                    present = false;
                    lock (this.cardPresent) {
                        this.cardPresent[readers[i].szReader] = present;
                    }
                    this.OnCardRemoved(new CardEventArgs(readers[i].szReader));
                }
            }
            return rc;
        }

        /// <summary>
        /// Removing a card that is not in the list does nothing. Only a null card throws.
        /// </summary>
        internal void RemoveCard(ICard card) {
            if (card == null) {
                throw new ArgumentNullException("card");
            }
            lock (this) {
                this.cards.Remove(card);
            }
        }

        /// <summary>
        /// Returns a read-only wrapper over the live list, not a snapshot, so it reflects later
        /// AddCard and RemoveCard calls.
        /// </summary>
        public IList<ICard> Cards {
            get {
                return this.cards.AsReadOnly();
            }
        }

        /// <summary>
        /// The raw native handle, for code that calls winscard with this context. It is zero after
        /// disposal.
        /// </summary>
        internal nint Handle {
            get {
                return this.contextHandle;
            }
        }

        /// <summary>
        /// Queries winscard on every read, so the result can change between reads.
        /// </summary>
        public bool IsValid {
            get {
#pragma warning disable
                SCardReturnCodes rc = SCardLibrary.SCardIsValidContext(this.Handle);
#pragma warning restore
                if (Logger.IsDebugEnabled) {
                    Logger.DebugFormat("SCardIsValidContext():");
                    Logger.DebugFormat(" - Context Handle ........ : {0}", this.contextHandle);
                    Logger.DebugFormat(" - Return Code ........... : {0}", rc);
                }
                return (rc == SCardReturnCodes.SCARD_S_SUCCESS);
            }
        }

        public static log4net.ILog Logger {
            get {
                return logger;
            }
        }

        /// <summary>
        /// Each read lists readers anew and adds unseen names to cardPresent.
        /// </summary>
        public IList<string> Readers {
            get {
                return GetCardReaderNames();
            }
        }

        public CardScopes Scope {
            get {
                return this.scope;
            }
        }
    }
}
