using System;

namespace Evsator.Application.Framework
{
    public interface IAuditSession
    {
        /// <summary>
        /// Time when data was created.
        /// </summary>
        DateTime StartTime { get; }

        /// <summary>
        /// How/if TWIC checks were done.
        /// </summary>
        TwicModes TwicMode { get; set; }

        /// <summary>
        /// The extracted FASC-N from smart card.
        /// </summary>
        string Fascn { get; set; }

        /// <summary>
        /// The modified FASC-N that TWIC CCL uses to check Agency-card for TWIC cards.
        /// </summary>
        string ManipulatedFascn { get; set; }

        /// <summary>
        /// The extracted cardholder name.
        /// </summary>
        string CardHolderName { get; set; }

        /// <summary>
        /// The extracted cardholder expiration.
        /// </summary>
        DateTime CardExpiration { get; set; }

        /// <summary>
        /// The number of PIN attempts until this credential successfully authenticated.
        /// </summary>
        int PinAttempts { get; set; }

        /// <summary>
        /// Time when the credential was verified.
        /// </summary>
        DateTime VerificationTime { get; set; }

        /// <summary>
        /// The outcome of performing CHUID validation.
        /// </summary>
        ChuidResults ValidChuid { get; set; }

        /// <summary>
        /// The outcome of performing biometric matching.
        /// </summary>
        BiometricResults BiometricMatch { get; set; }

        /// <summary>
        /// The number of biometric failures.
        /// </summary>
        int BiometricFailures { get; set; }

        /// <summary>
        /// The outcome of performing biometric matching.
        /// </summary>
        MatchTypes MatchType { get; set; }

        /// <summary>
        /// Holds the score of the match recorded in MatchType.
        /// </summary>
        int MatchScore { get; set; }

        /// <summary>
        /// The outcome of checking TWIC CCL.
        /// </summary>
        TwicCclResults TwicCclResult { get; set; }

        /// <summary>
        /// The outcome of checking PKI certificates.
        /// </summary>
        PkiResults PkiResult { get; set; }

        /// <summary>
        /// Value sent from client UI that can be logged.
        /// </summary>
        string OperatorUserName { get; }

        /// <summary>
        /// Value sent from client that can be logged.
        /// </summary>
        string MachineID { get; }

        /// <summary>
        /// Value sent from client that can be logged.
        /// </summary>
        string SystemID { get; }

        /// <summary>
        /// Time when the credential was verified.
        /// </summary>
        DateTime StopTime { get; set; }

        /// <summary>
        /// Whether the User PIN and the MachineID/SystemID matched the Smartcard/DB.
        /// </summary>
        AuthenticatedResults AuthenticatedResult { get; set; }

        /// <summary>
        /// Description that can be logged as verification failure reasons.
        /// </summary>
        string Description { get; set; }

        /// <summary>
        /// The passage option checked at the final decision to grant access.
        /// </summary>
        string PassageOption { get; set; }

        /// <summary>
        /// The overall decision whether to grant access to user.
        /// </summary>
        PassageResult PassageResult { get; set; }

        /// <summary>
        /// A CSV header that can be written to a log file.
        /// ie, "A, B, C, ..."
        /// </summary>
        string CsvHeader { get; }

        /// <summary>
        /// A CSV value that can be written to a log file.
        /// ie, "a, b, c, ..."
        /// </summary>
        string Csv { get; }

    }
}
