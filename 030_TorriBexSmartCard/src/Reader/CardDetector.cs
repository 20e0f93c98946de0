/*
 * Watches a card reader and raises CardDetection when a card is inserted or removed, or when
 * polling fails or stalls. Start picks one of two paths: a PCSCReader gets a background thread
 * that loops on GetStatus, while any other reader gets a one-shot timer whose CheckCard callback
 * polls CardPresent and re-arms itself. Each path has a watchdog thread that waits on a
 * ManualResetEvent, which the poller resets before each reader call and sets after it, and reports
 * a TimeoutException when that call stays open too long. Every handler call runs under
 * lockCallback, and Stop clears the running flags and sets both events so the loops end.
 */
using System;
using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;
using System.Threading;

namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Event args for a card detected event
    /// </summary>
    public class CardDetectionEventArgs : EventArgs
    {
        /// <summary>
        /// True if the card was inserted
        /// </summary>
        public bool IsCardInserted { get; set; }

        /// <summary>
        /// True if the thread has failed to run.  This can easily happen during shutdown of reader or stack.
        /// </summary>
        public Exception Error { get; set; }

        /// <summary>
        /// The ATR of the card (not set until the card is inserted).
        /// </summary>
        public byte[] ATR { get; set; }

        /// <summary>
        /// The associated card reader
        /// </summary>
        public IReader CardReader { get; set; }
    }

    /// <summary>
    /// Monitors a SmartCard Reader to detect if a card is inserted or not.
    /// </summary>
    public class CardDetector : ICardDetector
    {
        /// <summary>
        /// One-shot timer for non-PCSC readers: it has an infinite period and is re-armed at the
        /// end of each CheckCard, so two checks never overlap.
        /// </summary>
        private Timer cardTimer;
        /// <summary>
        /// Runs CardPresentThread for PCSC readers; the reference is kept when Stop cannot join it
        /// within 3 seconds, so Start can try joining it again.
        /// </summary>
        private Thread thread;
        /// <summary>
        /// Loop flag for the PCSC threads, separate from IsRunning; Start sets it, Stop clears it,
        /// and CardPresentThread clears it on exit so its watchdog ends too.
        /// </summary>
        private bool threadRunning;
        /// <summary>
        /// Watchdog for CheckCard, created only on the non-PCSC path.
        /// </summary>
        private Thread monitorCheckCardThread;
        /// <summary>
        /// Watchdog for CardPresentThread, started by that thread rather than by Start.
        /// </summary>
        private Thread monitorCardPresentThread;
        /// <summary>
        /// Held while a CardDetection handler runs, so handlers never run at the same time and
        /// RemoveAllEventHandlers waits for a running one.
        /// </summary>
        private object lockCallback = new object();
        /// <summary>
        /// Reset while CardReader.CardPresent is in progress and set afterwards; it starts signaled
        /// so the watchdog sees no stall before the first poll.
        /// </summary>
        private ManualResetEvent waitOnCheckCard = new ManualResetEvent(true);
        /// <summary>
        /// Reset around the GetStatus calls and set afterwards; it starts signaled for the same
        /// reason as waitOnCheckCard.
        /// </summary>
        private ManualResetEvent waitOnCardPresent = new ManualResetEvent(true);

        /// <summary>
        /// The multi-event detection event
        /// </summary>
        public event EventHandler<CardDetectionEventArgs> CardDetection;

        /// <summary>
        /// Creates a new instance of CardDector
        /// </summary>
        /// <param name="cardReader">The reader</param>
        /// <param name="cardInsertedDetectionInterval">Card detection interval</param>
        /// <param name="cardRemovedDetectionInterval">Card detection interval</param>
        /// <param name="powerOnCard">Power on the card when a card is inserted</param>
        public CardDetector(IReader cardReader, int cardInsertedDetectionInterval, int cardRemovedDetectionInterval, bool powerOnCard)
        {
            CardReader = cardReader;
            CardInsertedDetectionInterval = cardInsertedDetectionInterval;
            CardRemovedDetectionInterval = cardRemovedDetectionInterval;
            PowerOnCard = powerOnCard;
            // Neither Start nor Stop resets this, so a restarted detector keeps the last known
            // state until a poll disagrees.
            CardPresent = false;
        }

        /// <summary>
        /// Implicitly Stops this object if it's currently running.
        /// </summary>
        ~CardDetector()
        {
            // Only a running detector needs stopping; Stop may block up to 3 seconds joining the
            // PCSC thread.
            if (IsRunning)
            {
                Stop();
            }
        }

        /// <summary>
        /// The card reader associated with this object
        /// </summary>
        public IReader CardReader
        {
            get;
            private set;
        }

        /// <summary>
        /// The interval (in milliseconds) to check the card using CheckCard
        /// </summary>
        public int CardInsertedDetectionInterval { get; set; }

        /// <summary>
        /// The interval (in milliseconds) to check the card using CheckCard
        /// </summary>
        public int CardRemovedDetectionInterval { get; set; }

        /// <summary>
        /// If true, the SmartCard will be powered on with PowerOnCard()
        /// </summary>
        public bool PowerOnCard { get; set; }

        /// <summary>
        /// True if the detection thread is currently running.
        /// </summary>
        public bool IsRunning { get; private set; }

        /// <summary>
        /// True if the card is detected
        /// </summary>
        public bool CardPresent { get; private set; }

        /// <summary>
        /// Starts card deteaction
        /// </summary>
        public void Start()
        {
			// Polling needs an open reader, so a closed one fails here with NotOpenException
			// rather than at the first poll.
			if (!CardReader.IsOpen)
			{
                throw new NotOpenException(Resource.CardReaderNotOpenException);
			}
            // Restarting stops first, which disposes the old timer and cancels the PCSC reader
            // before new workers are made.
            if (IsRunning)
            {
                Stop();
            }
            IsRunning = true;
            // The reader's runtime type picks the path; only a PCSCReader is driven through
            // GetStatus.
            if (CardReader is PCSC.PCSCReader)
            {
                // Set before the join below, so an earlier thread that Stop could not join and
                // that is still looping keeps running, and no second loop is started.
                threadRunning = true;
                // Join(500) on a thread still alive waits half a second and returns false, which
                // skips creating a new thread.
                if (thread == null || thread.Join(500))
                {
                    thread = new Thread(CardPresentThread);
                    thread.IsBackground = true;
                    thread.Start();
                }
            }
            else
            {
                if (cardTimer == null)
                {
                    // The first check comes CardRemovedDetectionInterval ms after Start; later
                    // CheckCard picks the delay from CardPresent.
                    cardTimer = new Timer(CheckCard, null, CardRemovedDetectionInterval, Timeout.Infinite);
                }
                // A watchdog still alive after 500 ms is left in place; it reads the same
                // IsRunning flag, so it keeps serving the new timer.
                if (monitorCheckCardThread == null || monitorCheckCardThread.Join(500))
                {
                    monitorCheckCardThread = new Thread(OnMonitorCheckCard);
                    monitorCheckCardThread.IsBackground = true;
                    monitorCheckCardThread.Start();
                }
            }
                
        }

        /// <summary>
        /// Stops card detection
        /// </summary>
        public void Stop()
        {
            // IsRunning goes false first, so a CheckCard callback that fires now returns without
            // polling or re-arming the timer.
            IsRunning = false;
            // Setting both events releases any watchdog waiting on them; it then sees the cleared
            // flag and leaves its loop without a timeout report.
            waitOnCardPresent.Set();
            waitOnCheckCard.Set();
            if (CardReader is PCSCReader)
            {
                PCSCReader pr = CardReader as PCSCReader;
                threadRunning = false;
                try
                {
                    // The reader is cancelled before the join, which waits at most 3 seconds for
                    // the detection thread; any exception is ignored since the reader may already
                    // be closed.
                    pr.Cancel();
                }
                catch
                {
                    //Reader could be closed
                }
                if (null != thread)
                {
                    // If the thread is still alive after 3 seconds the reference is kept, so Start
                    // joins it instead of starting a second loop beside it.
                    if (thread.Join(3000))
                    {
                        thread = null;
                    }
                }
            }
            else
            {
                //Stop the timer
                if (cardTimer != null)
                {
                    // The timer is disabled before disposal and the field cleared; a callback
                    // already running finds cardTimer null or has its Change failure caught.
                    cardTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    cardTimer.Dispose();
                    cardTimer = null;
                }
            }
        }
        
        /// <summary>
        /// Returns CardPresent to false
        /// </summary>
        public void ResetCardState()
        {
            // With CardPresent false, the next poll that finds a card reports it as a fresh
            // insertion and powers it on again if PowerOnCard is set.
            CardPresent = false;
            PCSCReader pr = CardReader as PCSCReader;
            if (pr != null)
            {
                pr.Cancel();
            }
        }

        /// <summary>
        /// Removes all event handlers of CardDetection
        /// </summary>
        public void RemoveAllEventHandlers()
        {
            if (this.CardDetection != null)
            {
                // The lock makes removal wait for a handler that is running now; Monitor is
                // re-entrant, so a handler on the same thread can call this without deadlock.
                Monitor.Enter(lockCallback);
                try
                {
                    // GetInvocationList returns a separate array, so removing handlers while
                    // iterating over it is allowed.
                    foreach (Delegate del in CardDetection.GetInvocationList())
                    {
                        CardDetection -= (EventHandler<CardDetectionEventArgs>)del;
                    }
                }
                finally
                {
                    Monitor.Exit(lockCallback);
                }
            }
        }

        #region For Non-PCSC Readers
        /// <summary>
        /// Watchdog for CheckCard: while running it waits up to 15 seconds on waitOnCheckCard and
        /// reports only when a CardPresent call has kept the event reset that long.
        /// </summary>
        void OnMonitorCheckCard()
        {
            while (IsRunning)
            {
                if (!waitOnCheckCard.WaitOne(15000, false))
                {
                    //Check if shutting down
                    if (IsRunning)
                    {
                        if (this.CardDetection != null)
                        {
                            // TryEnter skips the report instead of waiting when a handler is
                            // already running; exceptions from handlers are swallowed.
                            if (Monitor.TryEnter(lockCallback))
                            {
                                try
                                {
                                    try
                                    {
                                        // The report carries only the reader and the error;
                                        // IsCardInserted stays false whatever the real card state.
                                        CardDetection(this, new CardDetectionEventArgs() { CardReader = CardReader, Error = new TimeoutException("CheckCard") });
                                    }
                                    catch { }
                                }
                                finally
                                {
                                    Monitor.Exit(lockCallback);
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (IsRunning)
                    {
                        // After a successful wait it pauses a second so a signaled event is not
                        // re-checked in a tight loop.
                        Thread.Sleep(1000);
                    }
                }
            }
        }
        /// <summary>
        /// Timer callback for non-PCSC readers: polls CardPresent once, raises an event on an error
        /// or a change of state, then re-arms the timer.
        /// </summary>
        private void CheckCard(object state)
        {
            bool cardPresent = false;
            bool fireError = false;
            if (!IsRunning)
            {
                // Returning here also skips the re-arm at the end, so a callback that arrives
                // after Stop ends polling.
                return;
            }
            try
            {
                // The event is reset only around the reader call, so the watchdog times that call
                // alone.
                waitOnCheckCard.Reset();
                try
                {
                    cardPresent = CardReader.CardPresent();
                }
                finally
                {
                    waitOnCheckCard.Set();
                }
            }
            catch (Exception ex)
            {
                // A failed poll leaves CardPresent unchanged; the error event repeats the stored
                // state and is dropped if another handler holds the lock.
                fireError = true;
                if (this.CardDetection != null)
                {
                    if (Monitor.TryEnter(lockCallback))
                    {
                        try
                        {
                            this.CardDetection(this, new CardDetectionEventArgs() { IsCardInserted = CardPresent, Error = ex, CardReader = CardReader });
                        }
                        catch { }
                        finally
                        {
                            Monitor.Exit(lockCallback);
                        }
                    }
                }
            }
            if (!fireError)
            {
                // Insertion: CardPresent is set before powering on. Example: stored false, poll
                // true, PowerOnCard set, so the ATR goes into the event, or on a power-on
                // exception Error holds it and ATR is null.
                if (CardPresent == false && cardPresent != false)
                {
                    CardPresent = true;
                    byte[] atr = null;
                    Exception powerOnTardy = null;
                    if (PowerOnCard)
                    {
                        try
                        {
                            atr = CardReader.PowerOnCard();
                        }
                        catch (Exception ex)
                        {
                            powerOnTardy = ex;
                        }
                    }
                    try
                    {
                        if (this.CardDetection != null)
                        {
                            // State-change events use a blocking Enter, unlike the error and
                            // timeout reports, so they wait for a running handler rather than
                            // being skipped.
                            Monitor.Enter(lockCallback);
                            try
                            {
                                this.CardDetection(this, new CardDetectionEventArgs() { IsCardInserted = CardPresent, Error = powerOnTardy, ATR = atr, CardReader = CardReader });
                            }
                            finally
                            {
                                Monitor.Exit(lockCallback);
                            }
                        }
                    }
                    catch
                    {
                    }
                }
                else if (CardPresent == true && cardPresent == false)
                {
                    // Removal: the event has no ATR and no error.
                    CardPresent = false;
                    try
                    {
                        if (this.CardDetection != null)
                        {
                            Monitor.Enter(lockCallback);
                            try
                            {
                                this.CardDetection(this, new CardDetectionEventArgs() { IsCardInserted = CardPresent, Error = null, CardReader = CardReader });
                            }
                            finally
                            {
                                Monitor.Exit(lockCallback);
                            }
                        }
                    }
                    catch
                    {
                    }
                }
            }
            try
            {
                //Restart the timer
                if (cardTimer != null)
                {
                    // Example: with a card present and intervals of 500 and 2000, the next check
                    // comes 500 ms after this one ends, or 2000 ms with no card; the catch absorbs
                    // a failure such as a timer disposed by a concurrent Stop.
                    cardTimer.Change((this.CardPresent) ? CardInsertedDetectionInterval : CardRemovedDetectionInterval, Timeout.Infinite);
                }
            }
            catch
            {
            }
        } 
        #endregion

        #region For PCSC Readers
        /// <summary>
        /// Watchdog for the PCSC loop: 25000 ms is the 10000 passed to each of the two GetStatus
        /// calls plus the 5000 ms pause between them, so a report comes only after the event has
        /// stayed reset that long.
        /// </summary>
        void OnMonitorCardPresent()
        {
            while (threadRunning)
            {
                if (!waitOnCardPresent.WaitOne(25000, false))
                {
                    //Check if shutting down
                    if (threadRunning)
                    {
                        if (this.CardDetection != null)
                        {
                            if (Monitor.TryEnter(lockCallback))
                            {
                                try
                                {
                                    try
                                    {
                                        // As in the non-PCSC watchdog, the report holds only the
                                        // reader and the error, with IsCardInserted left false.
                                        CardDetection(this, new CardDetectionEventArgs() { CardReader = CardReader, Error = new TimeoutException("SCardGetStatusChange") });
                                    }
                                    catch { }
                                }
                                finally
                                {
                                    Monitor.Exit(lockCallback);
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (threadRunning)
                    {
                        Thread.Sleep(1000);
                    }
                }
            }
        }
        /// <summary>
        /// PCSC detection loop: passes the last known state to GetStatus and raises CardDetection
        /// when the present bit differs from CardPresent.
        /// </summary>
        private void CardPresentThread()
        {
            try
            {
                byte[] atr = null;
                Exception ex = null;
                bool retValue = false;
                // The first known state passed to GetStatus mirrors CardPresent.
                PCSCReader.ScardApplicationState cardState = CardPresent
                    ? PCSCReader.ScardApplicationState.SCARD_STATE_PRESENT
                    : PCSCReader.ScardApplicationState.SCARD_STATE_EMPTY;
                PCSCReader pr = CardReader as PCSCReader;

                // Start has already set threadRunning; if Stop has cleared it since, end at once.
                if (!threadRunning)
                {
                    return;
                }

                //start monitor thread
                if (monitorCardPresentThread != null)
                {
                    // A watchdog from an earlier run is replaced only if it ends within 500 ms; if
                    // it is still looping it serves this run, since it reads the same
                    // threadRunning flag.
                    if (monitorCardPresentThread.Join(500))
                    {
                        monitorCardPresentThread = new Thread(OnMonitorCardPresent);
                        monitorCardPresentThread.IsBackground = true;
                        monitorCardPresentThread.Start();
                    }
                }
                else
                {
                    monitorCardPresentThread = new Thread(OnMonitorCardPresent);
                    monitorCardPresentThread.IsBackground = true;
                    monitorCardPresentThread.Start();
                }


                while (threadRunning)
                {
                    // With no handlers the reader is not polled, only a 100 ms sleep, so a change
                    // made meanwhile is seen at the first poll after a handler is added.
                    if (this.CardDetection != null)
                    {
                        atr = null;
                        ex = null;
                        retValue = false;
                        try
                        {
                            // Reset only around the status calls, so the watchdog measures
                            // GetStatus and the retry pause.
                            waitOnCardPresent.Reset();
                            // The CHANGED bit is cleared and only the low 16 bits kept, so the
                            // state GetStatus last returned is passed back as the known state.
                            cardState &= (PCSCReader.ScardApplicationState)0xFFFF & ~PCSCReader.ScardApplicationState.SCARD_STATE_CHANGED;
                            try
                            {
                                bool tryAgain = false;
                                try
                                {
                                    cardState = pr.GetStatus(cardState, 10000);
                                }
                                catch (TorriBex.SmartCard.Reader.PCSC.PCSCException pe)
                                {
                                    // Only SCARD_E_UNKNOWN_READER gets one retry after a 5 second
                                    // pause; other PC/SC errors, and a failure of the retry, go to
                                    // the outer catch.
                                    if (pe.ErrorCode == TorriBex.SmartCard.Reader.PCSC.PCSCReader.ScardError.SCARD_E_UNKNOWN_READER)
                                    {
                                        tryAgain = true;
                                    }
                                    else
                                    {
                                        throw;
                                    }
                                }
                                if (tryAgain)
                                {
                                    //When the reader is disconnected and connected to a different USB port
                                    //its name changes. 5 seconds wait should be enough for most cases to 
                                    //discover the new device  
                                    Thread.Sleep(5000);
                                    cardState = pr.GetStatus(cardState, 10000);
                                }
                            }
                            finally
                            {
                                waitOnCardPresent.Set();
                            }

                            if (threadRunning)
                            {
                                // An UNKNOWN state raises no event; the loop polls again after 100
                                // ms.
                                if (cardState == PCSCReader.ScardApplicationState.SCARD_STATE_UNKNOWN)
                                {
                                    Thread.Sleep(100);
                                    continue;
                                }
                                //check for card present
                                bool cardPresent = ((cardState & PCSCReader.ScardApplicationState.SCARD_STATE_PRESENT) == PCSCReader.ScardApplicationState.SCARD_STATE_PRESENT);
                                //if card present state changed
                                if (cardPresent != CardPresent)
                                {
                                    // Only a change of the present bit is reported; the ATR is
                                    // fetched only on insertion with PowerOnCard set, and a
                                    // power-on failure goes into Error.
                                    CardPresent = cardPresent;
                                    retValue = true;
                                    //if in present state, get ATR
                                    if ((CardPresent == true) && (PowerOnCard))
                                    {
                                        try
                                        {
                                            atr = this.CardReader.PowerOnCard();
                                        }
                                        catch (Exception ex1)
                                        {
                                            ex = ex1;
                                        }
                                    }
                                }
                            }

                        }
                        catch (Exception exx)
                        {
                            // A status failure is reported with CardPresent unchanged, and the
                            // loop continues after a 1 second pause.
                            ex = exx;
                            retValue = true;
                            Thread.Sleep(1000);
                        }
                        if (threadRunning)
                        {
                            if (retValue && this.CardDetection != null)
                            {
                                // TryEnter drops the event when another handler is running;
                                // CardPresent is already updated, so that change is not reported
                                // later.
                                if (Monitor.TryEnter(lockCallback))
                                {
                                    try
                                    {
                                        try
                                        {
                                            this.CardDetection(this, new CardDetectionEventArgs() { IsCardInserted = CardPresent, ATR = atr, Error = ex, CardReader = CardReader });
                                        }
                                        catch { }
                                    }
                                    finally
                                    {
                                        Monitor.Exit(lockCallback);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        Thread.Sleep(100);
                    }
                }

            }
            finally
            {
                // Clearing the flag on every exit, including an unexpected exception, also ends
                // the watchdog loop.
                threadRunning = false;
            }
        } 
        #endregion
    }
}
