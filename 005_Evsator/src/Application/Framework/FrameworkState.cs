/*
 * Enumerates the states the framework can report as it initializes, waits for and reads a card,
 * takes a PIN and a fingerprint, checks certificates, authenticates, registers users, sends
 * door-control messages and halts. The members have no explicit values, so each number follows
 * declaration order, starting with Unknown at zero. Inserting a member therefore shifts every
 * later number, which matters wherever the numbers are stored or compared.
 */
namespace Evsator.Application.Framework
{
    public enum FrameworkState
    {
        Unknown,
        Initializing,
        Initialized,
        AwaitingCardInsertion,
        CardInserted,
        CardRemoved,
        AwaitingPINInput,
        MaxPINAttemptsReached,
        PINEntered,
        PINEntryCanceled,
        InvalidPIN,
        AwaitingCardInfoRetrieval,
        CardRetrievalStart,
        CardRetrievalStep,
        CardRetrievalStop,
        CardInfoRetrieved,
        CardInfoRetrievalFailed,
        CardExpired,
        InsufficientCardData,
        UnknownCardType,
        NonAuthenticCard,
        NonFatalExceptionOccurred,
        AwaitingFingerprintCapture,
        FingerprintCaptured,
        FingerprintCaptureCanceled,
        FingerprintCaptureFailed,
        SubmittingCertificates,
        CertificatesValidated,
        CertificatesNotValidated,
        CertificatesPostponed,
        FingerPrintMatched,
        FingerPrintMissingFmrViews,
        FingerPrintDidNotMatch,
        UserAuthenticated,
        UserNotAuthenticated,
        AboutToRegister,
        RegistrationCanceled,
        CollectingUserFields,
        UserFieldsCollectionCanceled,
        Registering,
        Registered,
        RegisteredLocally,
        FailedToRegister,
        EndOfCycle,
        HaltingOperation,
        OperationHalted,
        FrameworkExecutionExited,
        FingerprintEnrolled,
        SendingDoorControlMessage,
        DoorControlFailed,
        DoorControlSucceeded
    }
}
