/*
 * Runs one card-processing cycle per inserted card: PIN entry, reading the card, expiry checks,
 * optional fingerprint matching, optional certificate checks, optional registration and optional
 * door-control output, and it ends by saving an audit record. Start hooks the reader's insert and
 * remove events, and each insertion starts a new thread that runs CardInserted. Every step is
 * reported through the FireProgress family to the progress indicator. The indicator's returned
 * _args carries the operator's answers back: cancel, prompt result, registration choice and
 * Wiegand converter. All reports share _syncObject and the single _args object. Stop sets
 * _requestStop, which the cycle polls between steps, and the finally block in CardInserted clears
 * the running flags so the next insertion can start.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Windows.Forms;
using Evsator.PivCheck.Fingerprints;
using Evsator.SecureStorage;
using log4net;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// This is the core class which controls the behavior of all application types.
    /// When an application wants to process user activity, it instantiates this class and calls
    /// CardInserted() regardless of whether the card is present in a smartcard reader, or the 
    /// smartcard info is obtained from a raw MIFARE blank, or from a smartcard520 emulator.
    /// </summary>
    public class FrameworkController : IFrameworkController, ISmartcardProgress
    {
        /// <summary>
        /// Used only in the finally block of CardInserted, to log failed audit uploads and failed
        /// local audit saves.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(FrameworkController));

        /// <summary>
        /// Supplies the configuration and every controller the cycle calls: audit, license,
        /// capture, verification, blacklist, door, remote communications and key manager.
        /// </summary>
        private readonly IApplicationFramework _framework;
        /// <summary>
        /// May be null; each Fire method then skips the report and leaves _args unchanged, so
        /// checks of _args after a report see values left over from earlier.
        /// </summary>
        private IFrameworkProgress _progressIndicator;
        /// <summary>
        /// When true, a successful authentication stores the card's fingerprint templates for the
        /// configured user and ends the cycle before registration and door control.
        /// </summary>
        private bool _fingerprintEnrollment;
        /// <summary>
        /// Set at the start of each cycle and cleared only by the removal handler; the cycle polls
        /// it through CardRemoved() between steps.
        /// </summary>
        private bool _cardInserted;
        /// <summary>
        /// Volatile because Stop writes it on the caller's thread while the worker thread reads it.
        /// </summary>
        private volatile bool _requestStop;
        /// <summary>
        /// Guards CardInserted against re-entry: a second insertion while a cycle runs returns at
        /// once.
        /// </summary>
        private volatile bool _running;
        /// <summary>
        /// Last reported state; written only while _syncObject is held.
        /// </summary>
        private FrameworkState _state;
        /// <summary>
        /// Passed to the keypad as the form to show PIN entry over.
        /// </summary>
        private Form _mainForm;

        /// <summary>
        /// Inclusive PIN length range passed to every keypad Acquire call.
        /// </summary>
        private const int MIN_PIN_DIGITS = 4;
        private const int MAX_PIN_DIGITS = 8;

        /// <summary>
        /// Evaluated on each access, so the cycle always uses the framework's current configuration
        /// object.
        /// </summary>
        private IApplicationConfiguration _config
        {
            get { return _framework.Configuration; }
        }

        /// <summary>
        /// No indicator, no enrollment and no form; Start supplies them later.
        /// </summary>
        public FrameworkController(IApplicationFramework framework)
            : this(framework, null, false, null)
        {
        }

        public FrameworkController(IApplicationFramework framework, IFrameworkProgress progressIndicator, bool fingerprintEnrollment, Form mainForm)
        {
            _framework = framework;
            _progressIndicator = progressIndicator;
            _fingerprintEnrollment = fingerprintEnrollment;
            _mainForm = mainForm;
        }

        /// <summary>
        /// Overwrites the values given to the constructor. Each call adds another handler to each
        /// reader event, and each Stop call removes one of them. If no reader is configured yet, no
        /// events are hooked and cycles start only through direct calls to CardInserted.
        /// </summary>
        public void Start(IFrameworkProgress progressIndicator, bool fingerprintEnrollment, Form mainForm)
        {
            _progressIndicator = progressIndicator;
            _fingerprintEnrollment = fingerprintEnrollment;
            _mainForm = mainForm;

            if (_config.SmartcardReader != null)
            {
                _config.SmartcardReader.CardInserted += SmartcardReader_CardInserted;
                _config.SmartcardReader.CardRemoved += SmartcardReader_CardRemoved;
            }
        }

        /// <summary>
        /// Does not wait for a running cycle: it only raises _requestStop, which the worker sees at
        /// its next check. If no cycle is running, the flag stays set until the next CardInserted
        /// clears it.
        /// </summary>
        public void Stop()
        {
            if (_config.SmartcardReader != null)
            {
                _config.SmartcardReader.CardInserted -= SmartcardReader_CardInserted;
                _config.SmartcardReader.CardRemoved -= SmartcardReader_CardRemoved;
            }
            _requestStop = true;
        }

        public void ForceStop()
        {
        }

        public bool IsCardInserted
        {
            get { return _cardInserted; }
        }

        public bool StopRequested
        {
            get { return _requestStop; }
        }

        /// <summary>
        /// True between cycles; CardInserted clears it and its finally block sets it again.
        /// </summary>
        private volatile bool _stopped = true;

        public bool Stopped
        {
            get { return _stopped; }
        }

        public bool IsRunning
        {
            get { return _running; }
        }

        /// <summary>
        /// Updated by SetStoppingAbility on each report sent through the five-argument
        /// FireProgress.
        /// </summary>
        private volatile bool _canBeStoppedNow = true;

        public bool CanBeStoppedNow
        {
            get { return _canBeStoppedNow; }
        }

        /// <summary>
        /// Serializes the reports coming from the worker thread, the removal thread and the
        /// card-read callbacks, so _args is never filled by two threads at once.
        /// </summary>
        private readonly object _syncObject = new object();
        /// <summary>
        /// One object is reused for every report; whatever the indicator returns replaces it, and
        /// the cycle reads the operator's answers from it after each report.
        /// </summary>
        private FrameworkProgressArgs _args = new FrameworkProgressArgs();

        /// <summary>
        /// Cancelling the keypad makes a blocked PIN Acquire on the worker return, after which the
        /// worker sees CardRemoved() and stops. The report runs on its own thread, so the reader's
        /// event callback never waits on _syncObject while the worker holds it.
        /// </summary>
        private void SmartcardReader_CardRemoved(object sender, EventArgs e)
        {
            _cardInserted = false;

            _framework.Configuration.KeypadDevice.Cancel();

            var thread = new System.Threading.Thread(() => FireProgress(FrameworkState.CardRemoved));
            thread.Start();
        }

        /// <summary>
        /// Runs the whole cycle on a new thread, so the reader's event returns at once; the reader
        /// name is read when that thread starts.
        /// </summary>
        private void SmartcardReader_CardInserted(object sender, EventArgs e)
        {
            var thread = new System.Threading.Thread(() => CardInserted(_config.SmartcardReader.Name));
            thread.Start();
        }

        /// <summary>
        /// Also fills LimitAttempts and AttemptsRemaining, and sets OperationSuccessful to false
        /// before the report, so the indicator must set it back to true for the match loop to try
        /// again. CanBeStoppedNow is left as it was, and PromptResult is not reset here.
        /// </summary>
        private void FireFingerprintDidNotMatchProgress(ICardholderCredentials credentials, int attemptsRemaining, string failureMessage)
        {
            lock (_syncObject)
            {
                _state = FrameworkState.FingerPrintDidNotMatch;

                if (_progressIndicator != null)
                {
                    if (_args == null)
                        _args = new FrameworkProgressArgs();

                    _args.Credentials = credentials;
                    _args.CurrentState = _state;
                    _args.RegistrationConfirmation = RegistrationConfirmation.Unknown;
                    _args.Exception = null;
                    _args.Message = failureMessage;
                    _args.OperationCanceled = false;
                    _args.OperationSuccessful = false;
                    _args.MaxIterations = 0;
                    _args.LimitAttempts = _config.LimitFingerprintMatchRetries;
                    _args.AttemptsRemaining = attemptsRemaining;

                    _args = _progressIndicator.Progress(_args);
                }
            }
        }

        /// <summary>
        /// After this report CardInserted checks OperationCanceled, so the indicator can stop the
        /// PIN retries.
        /// </summary>
        private void FireInvalidPIN(int attemptsLeft)
        {
            lock (_syncObject)
            {
                _state = FrameworkState.InvalidPIN;

                if (_progressIndicator != null)
                {
                    if (_args == null)
                        _args = new FrameworkProgressArgs();

                    _args.Credentials = null;
                    _args.CurrentState = _state;
                    _args.RegistrationConfirmation = RegistrationConfirmation.Unknown;
                    _args.Exception = null;
                    _args.Message = string.Empty;
                    _args.OperationCanceled = false;
                    _args.OperationSuccessful = false;
                    _args.MaxIterations = 0;
                    _args.AttemptsRemaining = attemptsLeft;

                    _args = _progressIndicator.Progress(_args);
                }
            }
        }

        /// <summary>
        /// These overloads report with successful set to true and an empty message.
        /// </summary>
        private void FireProgress(FrameworkState state)
        {
            FireProgress(state, true, string.Empty, null, null);
        }

        private void FireProgress(FrameworkState state, ICardholderCredentials credentials)
        {
            FireProgress(state, true, string.Empty, credentials, null);
        }

        private void FireProgress(FrameworkState state, Exception exception)
        {
            FireProgress(state, true, string.Empty, null, exception);
        }

        /// <summary>
        /// Sets the state, updates CanBeStoppedNow, resets the per-report fields of _args and
        /// returns the indicator's PromptResult, or Continue when there is no indicator.
        /// RegistrationConfirmation, WiegandConverter and CertificatesPostponed are not reset here,
        /// so values set by the indicator carry over into later reports.
        /// </summary>
        private PromptResult FireProgress(FrameworkState state, bool successful, string message,
                                          ICardholderCredentials credentials, Exception exception)
        {
            lock (_syncObject)
            {
                var result = PromptResult.Continue;

                _state = state;

                SetStoppingAbility(state);

                if (_progressIndicator != null)
                {
                    if (_args == null)
                        _args = new FrameworkProgressArgs();

                    _args.Credentials = credentials;
                    _args.CurrentState = _state;
                    _args.Exception = exception;
                    _args.Message = message;
                    _args.OperationCanceled = false;
                    _args.OperationSuccessful = successful;
                    _args.MaxIterations = 0;
                    // Reset, so an indicator that never sets PromptResult yields Continue.
                    _args.PromptResult = PromptResult.Continue;
                    
                    _args = _progressIndicator.Progress(_args);

                    result = _args.PromptResult;
                }

                return result;
            }
        }

        /// <summary>
        /// Cases without an assignment keep the previous value of _canBeStoppedNow, as does any
        /// state not listed. For example, a CardRemoved report that follows AwaitingPINInput leaves
        /// it false.
        /// </summary>
        private void SetStoppingAbility(FrameworkState state)
        {
            switch (state)
            {
                case FrameworkState.Initializing:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.Initialized:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.AwaitingCardInsertion:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.CardInserted:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.AwaitingPINInput:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.CardRemoved:
                    break;

                case FrameworkState.InvalidPIN:
                    break;

                case FrameworkState.MaxPINAttemptsReached:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.PINEntered:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.PINEntryCanceled:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.AwaitingCardInfoRetrieval:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.CardRetrievalStart:
                    break;

                case FrameworkState.CardRetrievalStep:
                    break;

                case FrameworkState.CardRetrievalStop:
                    break;

                case FrameworkState.CardInfoRetrieved:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.CardInfoRetrievalFailed:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.CardExpired:
                    break;

                case FrameworkState.InsufficientCardData:
                    break;

                case FrameworkState.UnknownCardType:
                    break;

                case FrameworkState.NonAuthenticCard:
                    break;

                case FrameworkState.NonFatalExceptionOccurred:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.AwaitingFingerprintCapture:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.FingerprintCaptured:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.FingerprintCaptureCanceled:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.FingerPrintMissingFmrViews:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.FingerprintCaptureFailed:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.FingerprintEnrolled:
                    break;

                case FrameworkState.SubmittingCertificates:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.CertificatesValidated:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.CertificatesNotValidated:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.CertificatesPostponed:
                    break;

                case FrameworkState.FingerPrintMatched:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.FingerPrintDidNotMatch:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.UserAuthenticated:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.UserNotAuthenticated:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.AboutToRegister:
                    break;

                case FrameworkState.CollectingUserFields:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.UserFieldsCollectionCanceled:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.Registering:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.Registered:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.RegistrationCanceled:
                    break;

                case FrameworkState.RegisteredLocally:
                    break;

                case FrameworkState.FailedToRegister:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.HaltingOperation:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.OperationHalted:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.FrameworkExecutionExited:
                    _canBeStoppedNow = false;
                    break;

                case FrameworkState.SendingDoorControlMessage:
                    _canBeStoppedNow = false;
                    break;
                
                case FrameworkState.DoorControlFailed:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.DoorControlSucceeded:
                    _canBeStoppedNow = true;
                    break;

                case FrameworkState.EndOfCycle:
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Both checks below read shared flags that other threads write, so callers poll them
        /// between steps rather than once.
        /// </summary>
        private bool ExitRequested()
        {
            return _requestStop;
        }

        private bool CardRemoved()
        {
            return (!_cardInserted);
        }

        /// <summary>
        /// Runs one full cycle on the calling thread and returns only when it has ended. Every
        /// return, including the early ones, goes through the finally block, which saves the audit
        /// record, reports UserNotAuthenticated when exitNow is set, and clears the running flags.
        /// </summary>
        public void CardInserted(string readerName)
        {
            if (_running)
                return;
            
            _cardInserted = true;

            // These flags are set in this order before any report, so IsRunning is already true
            // while the CardInserted report is shown.
            _stopped = false;
            _running = true;
            _requestStop = false;

            // Stays null if the cycle ends before the audit session is created, and the finally
            // block then saves no record.
            IAuditSession audit = null;
            // Marks the endings that count as a failed authentication; endings on removal, stop or
            // cancel leave it false.
            var exitNow = false;

            try
            {
                var isCanceled = false;
                var unknownCardType = false;
                var authenticationFailed = false;
                string failureMessage = "";

                FireProgress(FrameworkState.CardInserted);
                // The indicator can cancel right after insertion; no audit session exists yet and
                // no UserNotAuthenticated is reported.
                if (_args.OperationCanceled)
                    return;

                audit = _framework.AuditController.Create();

                // Allows one pass of the PIN loop unless an InvalidPinException supplies the
                // reader's remaining try count.
                var retries = 1;
                ICardholderCredentials credentials = null;

                try
                {
                    // When no reader is set up, as when CardInserted is called directly, the first
                    // entry of CardReaderDevices is selected. An empty list leaves the reader
                    // null, and the exception below is reported as NonFatalExceptionOccurred by
                    // the catch further down.
                    if (_config.SmartcardReader == null)
                    {
                        foreach (var config in _config.CardReaderDevices)
                        {
                            _config.SetSmartcardDevice(config);
                            break;
                        }
                    }

                    if (_config.SmartcardReader == null)
                        throw new Exception("Could not initialize smart card reader");

                    _config.SmartcardReader.Name = readerName;

                    // The loop repeats only after a wrong PIN with tries left that the operator
                    // did not cancel; every other path breaks out.
                    while (!_requestStop && credentials == null && retries > 0)
                    {
                        // Step 1: If _pin is false and smartcard reader doesn't provide PIN reading,
                        // assume nothing has to be done in this step.

                        string pin = null;
                        if (_config.UsePin)
                        {
                            // Step 1: Ask for PIN.

                            FireProgress(FrameworkState.AwaitingPINInput);

                            // AuthenTec reader asks for PIN on its own, so such steps are bypassed.
                            if (!_config.SmartcardReader.ProvidesPin)
                                pin = _config.KeypadDevice.Acquire(MIN_PIN_DIGITS, MAX_PIN_DIGITS, _mainForm);

                            // Counts each prompt, including those where the reader reads the PIN
                            // itself.
                            audit.PinAttempts++;

                            if (CardRemoved() || ExitRequested())
                                break;

                            // An empty keypad PIN ends the loop as cancelled unless fingerprint
                            // verification is on. With it on, the card is read without PIN
                            // verification, and isCanceled later forces fingerprint matching.
                            if (string.IsNullOrEmpty(pin) && !_config.SmartcardReader.ProvidesPin && !_config.VerifyFingerprintImage)
                            {
                                isCanceled = true;
                                break;
                            }

                            if (string.IsNullOrEmpty(pin) && !_config.SmartcardReader.ProvidesPin)
                                isCanceled = true;

                            if (!_config.SmartcardReader.ProvidesPin)
                                FireProgress(FrameworkState.PINEntered);

                            // Step 2: If there is any PIN (either provided by keypad, or provided
                            // implicitly by the smartcard reader), retrieve card info by
                            // sending VERIFY command. In this step, premature interruption can occur.
                            if (_requestStop)
                                break;
                        }

                        // Reached on every pass, including when UsePin is off and pin stays null.
                        FireProgress(FrameworkState.AwaitingCardInfoRetrieval);

                        if (_requestStop)
                            break;

                        try
                        {
                            // Verification is requested only when UsePin is on and there is a PIN,
                            // either typed or read by the reader. For example, UsePin on, an empty
                            // keypad entry and fingerprint verification on gives pin null and the
                            // flag false. This controller is passed as the ISmartcardProgress
                            // sink.
                            credentials = _config.SmartcardReader.Acquire(pin,
                                _config.UsePin && (!string.IsNullOrEmpty(pin) || _config.SmartcardReader.ProvidesPin),
                                _framework.LicenseController.Options[LicenseOptions.UsePivModulo], audit, this);
                            FireProgress(FrameworkState.CardInfoRetrieved, credentials);

                            if (_config.UsePin)
                            {
                                if (!string.IsNullOrEmpty(pin) || _config.SmartcardReader.ProvidesPin)
                                {
                                    // A credential flag named SPECancelled ends the cycle as
                                    // cancelled and failed, but only when fingerprint verification
                                    // is off.
                                    if (!_config.VerifyFingerprintImage && credentials.Get<bool>("SPECancelled"))
                                    {
                                        isCanceled = true;
                                        exitNow = true;
                                    }
                                }
                            }
                            // We were able to retrieve card info without errors, so we are done.
                            break;
                        }
                        catch (InvalidPinException e)
                        {
                            // The reader's remaining count becomes the loop counter. With 2,
                            // InvalidPIN is reported with 2 and the PIN is asked again; with 0,
                            // the cycle ends as failed.
                            retries = e.RemainingTries;

                            if (retries == 0)
                            {
                                exitNow = true;
                                authenticationFailed = true;
                                break;
                            }

                            FireInvalidPIN(retries);
                            if (_args.OperationCanceled)
                            {
                                isCanceled = true;
                                exitNow = true;
                                break;
                            }
                        }
                        catch (UnknownCardTypeException)
                        {
                            // Unknown, non-authentic and any other read failure all end the loop
                            // with unknownCardType set. A generic exception is reported as
                            // NonAuthenticCard with the exception attached.
                            FireProgress(FrameworkState.UnknownCardType);

                            unknownCardType = true;
                            break;
                        }
                        catch (NonAuthenticCardException)
                        {
                            FireProgress(FrameworkState.NonAuthenticCard);

                            unknownCardType = true;
                            break;
                        }
                        catch (Exception ex)
                        {
                            FireProgress(FrameworkState.NonAuthenticCard, ex);

                            unknownCardType = true;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches reader setup failures and exceptions thrown by reports inside the
                    // loop; exitNow makes the finally block add UserNotAuthenticated.
                    FireProgress(FrameworkState.NonFatalExceptionOccurred, ex);

                    exitNow = true;
                    return;
                }

                // Ends without further reports here, but the finally block still reports
                // UserNotAuthenticated if the loop had set exitNow, for example after the last
                // wrong PIN.
                if (CardRemoved() || ExitRequested())
                    return;

                // When fingerprint verification is on, a skipped PIN does not end the cycle; it
                // continues to fingerprint matching instead.
                if (isCanceled && !_config.VerifyFingerprintImage)
                {
                    FireProgress(FrameworkState.PINEntryCanceled);
                    return;
                }

                // exitNow is already true from the PIN loop, so the finally block follows these
                // two reports with UserNotAuthenticated.
                if (authenticationFailed)
                {
                    FireProgress(FrameworkState.MaxPINAttemptsReached);
                    FireProgress(FrameworkState.CardInfoRetrievalFailed);
                    return;
                }

                if (unknownCardType || credentials == null)
                {
                    FireProgress(FrameworkState.CardInfoRetrievalFailed);
                    exitNow = true;
                    return;
                }

                if (CardRemoved())
                    return;

                // A default date means the card gave no expiration date.
                if (credentials.ExpirationDate == default(DateTime))
                {
                    FireProgress(FrameworkState.InsufficientCardData);
                    exitNow = true;
                    return;
                }

                // Compared with local time, so a card that expires at this very moment already
                // counts as expired.
                if (credentials.ExpirationDate <= DateTime.Now)
                {
                    FireProgress(FrameworkState.CardExpired);
                    exitNow = true;
                    return;
                }

                ((CardholderCredentials)credentials).Set("System.Client.SystemID", _framework.LicenseController.SystemID);
                ((CardholderCredentials)credentials).Set("System.Client.MachineID", _framework.LicenseController.MachineID);
                ((CardholderCredentials)credentials).Set("System.Client.UserID", _framework.Configuration.UserId);

                // A template counts as non-empty only if one of bytes 2 to 5 is non-zero. Cards
                // whose templates are all null, shorter than 6 bytes or zero there skip
                // fingerprint matching, even when it is configured, unless the PIN was skipped.
                var emptyFingerprints = true;

                foreach (var bytes in credentials.FingerprintTemplates)
                {
                    if (bytes != null && bytes.Length >= 6)
                    {
                        if (bytes[2] != 0 || bytes[3] != 0 || bytes[4] != 0 || bytes[5] != 0)
                        {
                            emptyFingerprints = false;
                        }
                    }
                }

                // The fingerprint step runs when a template is non-empty, or when the PIN was
                // skipped, even if every template is empty.
                if (_config.VerifyFingerprintImage && (!emptyFingerprints || isCanceled))
                {
                    // A looser test than the one above: any template longer than one byte counts.
                    // When this step is entered only because the PIN was skipped, an all-zero
                    // six-byte template still counts as present.
                    var fingerprintsPresent = false;
                    foreach (var template in credentials.FingerprintTemplates)
                    {
                        if (template != null && template.Length > 1)
                        {
                            fingerprintsPresent = true;
                            break;
                        }
                    }

                    if (!fingerprintsPresent)
                    {
                        audit.Description = "No fingerprint data present on card";
                        audit.BiometricMatch = BiometricResults.NoSample;

                        FireProgress(FrameworkState.InsufficientCardData);
                        exitNow = true;
                        return;
                    }

                    // With no limit, retries starts at Int32.MaxValue and is never decremented, so
                    // only a stop, a removal or the operator ends the loop.
                    retries = _config.LimitFingerprintMatchRetries ? _config.FingerprintMatchRetries : Int32.MaxValue;

                    while (!_requestStop && retries > 0)
                    {
                        if (CardRemoved() || ExitRequested())
                            break;

                        FireProgress(FrameworkState.AwaitingFingerprintCapture);

                        try
                        {
                            // The finger types passed to the capture controller are derived from
                            // the card's templates; a null image means the operator cancelled.
                            var fingerprintImage = _framework.CaptureController.Acquire(new FmrExtractor().GetFingerTypes(credentials.FingerprintTemplates), true);

                            // Reported before the null check, so a cancelled capture shows
                            // FingerprintCaptured and then FingerprintCaptureCanceled.
                            FireProgress(FrameworkState.FingerprintCaptured);

                            if (fingerprintImage == null)
                                throw new CaptureCancelledException("The fingerprint capture operation was cancelled by the operator.");

                            if (CardRemoved() || ExitRequested())
                                break;

                            try
                            {
                                // A card with one finger view gets a warning report with
                                // successful set to false, but matching still goes ahead.
                                if (new FmrExtractor().GetFingerViews(credentials.FingerprintTemplates) == 1)
                                {
                                    FireProgress(FrameworkState.FingerPrintMissingFmrViews, false, "Non-compliant card: only one fingerprint found", credentials, null);
                                }

                                // A mismatch surfaces as an exception. Any exception here is
                                // caught just below and counted as a failed match with its
                                // message, so it never reaches the capture catches further down.
                                _framework.VerificationController.Authenticate(credentials, fingerprintImage, audit);
                                audit.BiometricMatch = BiometricResults.Match;
                                audit.Description = "";
                                FireProgress(FrameworkState.FingerPrintMatched, true, "The fingerprint template was matched", credentials, null);
                                break;
                            }
                            catch (Exception ua)
                            {
                                failureMessage = ua.Message;
                            }

                            audit.BiometricFailures++;
                            audit.BiometricMatch = BiometricResults.NoMatch;

                            // With a limit of 3, the third mismatch brings retries to 0 and the
                            // cycle ends whatever the operator answers.
                            if (_config.LimitFingerprintMatchRetries)
                                retries--;

                            FireFingerprintDidNotMatchProgress(credentials, retries, failureMessage);

                            // The operator continues only by setting OperationSuccessful to true
                            // during the mismatch report; otherwise the cycle ends as failed.
                            if (!_args.OperationSuccessful || retries == 0)
                            {
                                exitNow = true;
                                audit.Description = "Failed to match biometric";
                                break;
                            }

                            // The fingerprint did not match so the while loop will enter
                            // the loop again.
                        }
                        catch (CaptureCancelledException ex)
                        {
                            // Cancelled capture, failed capture and any other error all end the
                            // cycle as failed and record the same audit description.
                            FireProgress(FrameworkState.FingerprintCaptureCanceled, ex);
                            exitNow = true;
                            audit.Description = "Failed to match biometric";
                            break;
                        }
                        catch (CaptureException ex)
                        {
                            FireProgress(FrameworkState.FingerprintCaptureFailed, ex);
                            exitNow = true;
                            audit.Description = "Failed to match biometric";
                            break;
                        }
                        catch (Exception ex)
                        {
                            FireProgress(FrameworkState.NonFatalExceptionOccurred, ex);
                            exitNow = true;
                            audit.Description = "Failed to match biometric";
                            break;
                        }
                    }

                    // A loop left through removal or stop without exitNow falls through to the
                    // check below.
                    if (exitNow)
                        return;
                }

                if (CardRemoved() || ExitRequested())
                    return;

                // Reset for each cycle; it becomes true only when the operator continues without
                // certificate validation.
                _args.CertificatesPostponed = false;

                // Repeats while the operator answers Retry after a failed validation.
                if (_config.EnableCertificateHandling)
                {
                    var retry = false;
                    do
                    {
                        try
                        {
                            FireProgress(FrameworkState.SubmittingCertificates, true, null, credentials, null);
                            try
                            {
                                _framework.BlacklistController.Verify(credentials, true, audit);
                                // failureMessage is not cleared on success, so it can still hold
                                // text from an earlier failed fingerprint attempt.
                                FireProgress(FrameworkState.CertificatesValidated, true, failureMessage, credentials, null);
                                retry = false;
                            }
                            catch (Exception ex)
                            {
                                failureMessage = ex.Message;

                                var res = FireProgress(FrameworkState.CertificatesNotValidated, false, failureMessage, credentials, null);
                                // Stop ends the cycle as failed, Retry validates again, and
                                // Continue marks both checks as not done and goes on.
                                if (res == PromptResult.Stop)
                                {
                                    exitNow = true;
                                    break;
                                }
                                else if (res == PromptResult.Retry)
                                {
                                    retry = true;
                                }
                                else if (res == PromptResult.Continue)
                                {
                                    audit.TwicCclResult = TwicCclResults.NotChecked;
                                    audit.PkiResult = PkiResults.NotChecked;

                                    FireProgress(FrameworkState.CertificatesPostponed);
                                    _args.CertificatesPostponed = true;
                                    retry = false;
                                }
                            }

                            // The audit description takes whatever failureMessage holds at this
                            // point.
                            audit.Description = failureMessage;
                        }
                        catch (Exception ex)
                        {
                            // Catches failures outside validation, such as an exception thrown
                            // from a report.
                            FireProgress(FrameworkState.NonFatalExceptionOccurred, ex);
                            exitNow = true;
                            break;
                        }
                    } while (!_requestStop && retry == true);

                    if (exitNow)
                        return;
                }

                if (CardRemoved() || ExitRequested())
                    return;

                // Recorded before enrollment, registration and door control, so a later failure
                // there does not change this result.
                audit.AuthenticatedResult = AuthenticatedResults.Authenticated;
                FireProgress(FrameworkState.UserAuthenticated, true, null, credentials, null);

                // Templates go to the user whose id matches the configured UserId. The
                // FingerprintEnrolled report runs on a new thread, and the cycle returns without
                // registration, door control or EndOfCycle.
                if (_fingerprintEnrollment)
                {
                    foreach (var user in _config.Users)
                    {
                        if (user.UserId == _config.UserId)
                        {
                            user.Fingerprints = credentials.FingerprintTemplates;
                            _config.Save();
                            break;
                        }
                    }

                    new System.Threading.Thread(() => FireProgress(FrameworkState.FingerprintEnrolled)).Start();

                    return;
                }

                // Without the Plus license the cycle ends here: no registration, no door control
                // and no EndOfCycle.
                if (!_framework.LicenseController.IsPlusLicensed)
                    return;

                try
                {
                    // Registration runs only when prompting is configured; otherwise the cycle
                    // goes straight to door control.
                    if (_config.PromptForRegistration)
                    {
                        FireProgress(FrameworkState.AboutToRegister);
                        // The indicator sets the choice during the AboutToRegister report;
                        // FireProgress does not reset it, so an indicator that leaves it alone
                        // keeps the earlier value.
                        var confirmation = _args.RegistrationConfirmation;

                        if (confirmation == RegistrationConfirmation.CancelRegistration)
                        {
                            FireProgress(FrameworkState.RegistrationCanceled);
                            return;
                        }

                        // The configured user fields are copied into the credentials so the
                        // indicator can fill them in during the CollectingUserFields report.
                        if (_config.UserFields != null && _config.UserFields.Count > 0)
                        {
                            credentials.UserFields.Clear();
                            foreach (var userField in _config.UserFields)
                                credentials.UserFields.Add(userField);

                            FireProgress(FrameworkState.CollectingUserFields, true, "", credentials, null);
                            if (_args.OperationCanceled)
                            {
                                FireProgress(FrameworkState.UserFieldsCollectionCanceled);
                                return;
                            }
                        }

                        // Loops only while a server submission fails and the operator picks
                        // ProceedToRegister again. A choice that is neither ProceedToRegister nor
                        // SaveLocally reports Registering, submits nothing and leaves the loop.
                        var registrationFailed = false;

                        // This block handles submitting the credentials to the server.
                        // If this fails, it may retry or save the credentials locally
                        do
                        {
                            FireProgress(FrameworkState.Registering);

                            try
                            {
                                if (confirmation == RegistrationConfirmation.ProceedToRegister)
                                {
                                    try
                                    {
                                        _framework.RemoteCommunications.SubmitCredentials(credentials);
                                        FireProgress(FrameworkState.Registered);
                                        registrationFailed = false;
                                    }
                                    catch (Exception ei)
                                    {
                                        failureMessage = ei.Message;
                                        FireProgress(FrameworkState.FailedToRegister, false, failureMessage, null, null);

                                        // After a failed submission the operator can retry, save
                                        // locally or cancel. Cancel leaves only the loop, so door
                                        // control below still runs.
                                        confirmation = _args.RegistrationConfirmation;
                                        if (confirmation == RegistrationConfirmation.ProceedToRegister)
                                        {
                                            registrationFailed = true;
                                        }
                                        else if (confirmation == RegistrationConfirmation.SaveLocally)
                                        {
                                            RegisterLocally(credentials);
                                            FireProgress(FrameworkState.RegisteredLocally);
                                            break;
                                        }
                                        else if (confirmation == RegistrationConfirmation.CancelRegistration)
                                        {
                                            break;
                                        }
                                    }
                                }
                                else if (confirmation == RegistrationConfirmation.SaveLocally)
                                {
                                    RegisterLocally(credentials);
                                    FireProgress(FrameworkState.RegisteredLocally);
                                    registrationFailed = false;
                                }
                            }
                            catch (Exception ex)
                            {
                                // Covers failures outside the submission call, such as a progress
                                // report that throws.
                                FireProgress(FrameworkState.FailedToRegister, false, ex.Message, credentials, ex);

                                confirmation = _args.RegistrationConfirmation;
                                if (confirmation == RegistrationConfirmation.ProceedToRegister)
                                {
                                    registrationFailed = true;
                                }
                                else if (confirmation == RegistrationConfirmation.SaveLocally)
                                {
                                    RegisterLocally(credentials);
                                    FireProgress(FrameworkState.RegisteredLocally);
                                    break;
                                }
                                else if (confirmation == RegistrationConfirmation.CancelRegistration)
                                {
                                    break;
                                }
                            }
                        } while (registrationFailed == true);
                    }
                }
                catch (Exception ex)
                {
                    // A RegisterLocally call that fails inside the catch above ends up here, as
                    // does any failing report in the registration block.
                    FireProgress(FrameworkState.NonFatalExceptionOccurred, ex);
                    return;
                }

                // This block handles releasing the credentials to the door controller.
                // If sending the credentials to the door controller fails for whatever
                // reason the operation just terminates.
                if (_config.PromptForRegistration
                    ? _framework.Configuration.DoorControlOptions.UseDoorControlInRegistrationMode
                      && _framework.Configuration.DoorControlOptions.UseDoorControl
                    : _framework.Configuration.DoorControlOptions.UseDoorControl)
                {
                    // Reached when UseDoorControl is on and, in registration mode,
                    // UseDoorControlInRegistrationMode is also on.
                    try
                    {
                        FireProgress(FrameworkState.SendingDoorControlMessage, true, string.Empty, credentials, null);

                        // The indicator picks the converter during the SendingDoorControlMessage
                        // report; with none, nothing is sent and neither success nor failure is
                        // reported.
                        if (_args.WiegandConverter != null)
                        {
                            audit.PassageOption = _args.WiegandConverter.Description;
                            audit.PassageResult = _framework.DoorController.SendCardRead(_args.WiegandConverter, credentials);
                            FireProgress(FrameworkState.DoorControlSucceeded, true,
                                string.Concat("Wiegand data sent to ", _args.WiegandConverter.Description, "."),
                                credentials, null);
                        }
                    }
                    catch (Exception ex)
                    {
                        // I/O and socket errors are recorded as a communication error; any other
                        // error counts as Denied.
                        audit.PassageResult = (ex is IOException || ex is SocketException) ? PassageResult.CommunicationError : PassageResult.Denied;

                        FireProgress(FrameworkState.DoorControlFailed, false,
                            "Failed to send Wiegand data: " + ex.Message, credentials, ex);
                        // Returns without setting exitNow, so a door failure does not add
                        // UserNotAuthenticated.
                        return;
                    }
                }

                if (ExitRequested())
                    return;

                // Reported only when the cycle runs through to the end without a stop.
                FireProgress(FrameworkState.EndOfCycle);
            }
            catch (System.Threading.ThreadAbortException)
            {
                // The exception thrown when application code calls Thread.Abort()
                // is supposed to be propagated so as to enable the standard
                // thread shutdown.
                return;
            }
            catch (Exception ex)
            {
                // No non-Abort exception should ever get here.
                FireProgress(FrameworkState.NonFatalExceptionOccurred, ex);
                return;
            }
            finally
            {
                // Runs on every exit. A record is saved only when an audit session exists and its
                // Fascn is set; a failed server upload falls back to a local save, and local
                // failures are only logged.
                if (audit != null && audit.Fascn != null)
                {
                    if (_config.SendAuditRecordToServer)
                    {
                        // StopTime is set only on the server branch.
                        audit.StopTime = DateTime.Now;

                        IList<IAuditSession> sessions = new List<IAuditSession>();
                        sessions.Add(audit);

                        try
                        {
                            _framework.RemoteCommunications.UploadAuditSessions(sessions, null);
                        }
                        catch (Exception ex)
                        {
                            log.WarnFormat("Could not save audit record to server: {0}", ex.Message);
                            try
                            {
                                _framework.AuditController.Save(audit);
                            }
                            catch (Exception ex2)
                            {
                                log.ErrorFormat("Could not save audit record locally: {0}", ex2.Message);
                            }
                        }
                    }
                    else
                    {
                        try
                        {
                            _framework.AuditController.Save(audit);
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Could not save audit record locally: {0}", ex.Message);
                        }
                    }
                }

                // Reported while _running is still true, so an insertion during this report is
                // ignored.
                if (exitNow)
                    FireProgress(FrameworkState.UserNotAuthenticated);

                _stopped = true;
                _running = false;
                // Cleared so that a Stop issued during this cycle does not carry over to the next
                // one.
                _requestStop = false;
            }
        }

        /// <summary>
        /// Writes the credentials to an encrypted file named from ServerUrl plus a yyyyMMdd-HHmmss
        /// stamp, creating the folder if it is missing. Two saves within the same second use the
        /// same file name.
        /// </summary>
        private void RegisterLocally(ICardholderCredentials chc)
        {
            var offlineSubmissionFolder = _config.OfflineFolder;
            var offlineFile = Path.Combine(offlineSubmissionFolder,
                _config.ServerUrl + "_" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + ".dat");

            if (!Directory.Exists(offlineSubmissionFolder))
                Directory.CreateDirectory(offlineSubmissionFolder);

            // Encrypts with the key manager's public key.
            var edf = new EncryptedDataFile
                          {
                              CryptoProvider = new CryptoProvider(_framework.KeyManager.PubKey, true)
                          };
            edf.Set("credential", chc);
            edf.Save(offlineFile);
        }

        /// <summary>
        /// Takes the same lock and fills the same _args as the other reports, setting MaxIterations
        /// to the number of steps given. It does not update CanBeStoppedNow.
        /// </summary>
        public void BeginCardRetrieval(string openningMessage, int maxIterations)
        {
            lock (_syncObject)
            {
                _state = FrameworkState.CardRetrievalStart;

                if (_progressIndicator != null)
                {
                    if (_args == null)
                        _args = new FrameworkProgressArgs();

                    _args.Credentials = null;
                    _args.CurrentState = _state;
                    _args.RegistrationConfirmation = RegistrationConfirmation.Unknown;
                    _args.Exception = null;
                    _args.Message = openningMessage;
                    _args.OperationCanceled = false;
                    _args.OperationSuccessful = true;
                    _args.MaxIterations = maxIterations;

                    _args = _progressIndicator.Progress(_args);
                }
            }
        }

        /// <summary>
        /// Sends a step message with the CardRetrievalStep state.
        /// </summary>
        public void CardRetrievalStep(string message)
        {
            FireProgress(FrameworkState.CardRetrievalStep, true, message, null, null);
        }

        /// <summary>
        /// Reports CardRetrievalStop; that state leaves CanBeStoppedNow as it was.
        /// </summary>
        public void EndCardRetrieval()
        {
            FireProgress(FrameworkState.CardRetrievalStop);
        }
    }
}
