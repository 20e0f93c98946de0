/*
 * Declares the shared value sets for online mode, PAM logging, reader model and state, panel type,
 * operator prompts and their results, reader type, registration confirmation and user role. Every
 * member has an explicit integer, so a value stays the same if members are reordered or new ones
 * are added between them.
 */
using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Determines whether the system enforces online access, offline access, or checks first.
    /// </summary>
    [Obfuscation]
    public enum OnlineMode
    {
        /// <summary>
        /// Zero is the default for an unassigned OnlineMode, so Auto applies unless another mode is
        /// set.
        /// </summary>
        Auto = 0,
        Online = 1,
        Offline = 2,
    }

    public enum PamLoggingLevel
    {
        /// <summary>
        /// Levels rise from Error (0) to Verbose (3), so integer comparisons follow that order.
        /// </summary>
        Error = 0,
        Warning = 1,
        Info = 2,
        Verbose = 3,
    }

    public enum PamReaderModel
    {
        HIDpivCLASSPkiPlusPinReader = 0,
        VeridtMultiMode = 1,
        VeridtGuardDog = 2,
        ScmPat1241 = 3,
        HIDpivCLASSBioReader = 4,
        HIDpivCLASSCakReader = 5,
        VeridtStealthBio = 6,
        VeridtStealthDual = 7,
        VeridtStealthLite = 8,
        IdentivUTrustTSReader = 9,
        IdentivUTrustTSReaderPinToPacs = 10,
        IdentivUTrustTSReaderContactPin = 11,
        VeridtStealth = 12,
        VeridtStealthDualLite = 13,
    }

    public enum PamReaderState
    {
        Online = 0,
        Offline = 1,
        Tampered = 2,
    }

    public enum PanelType
    {
        EmbeddedAuthentication = 0,
        PAMv5 = 1,
        PAMv4 = 2,
    }

    public enum PromptResult
    {
        Unknown = 0,
        Continue = 1,
        Stop = 2,
        Retry = 3,
        Remove = 4,
    }

    public enum PromptType
    {
        Unknown = 0,
        ContinueStop = 1,
        ContinueStopRetry = 2,
        ContinueStopRetryRemove = 3,
    }

    public enum ReaderType
    {
        /// <summary>
        /// Values skip 1, 2, 4 and 5, so casting one of those integers gives a ReaderType with no
        /// named member.
        /// </summary>
        Belrodor = 0,
        PivCLASS = 3,
        Identiv = 6,
    }

    public enum RegistrationConfirmation
    {
        Unknown = 0,
        ProceedToRegister = 1,
        SaveLocally = 2,
        CancelRegistration = 3,
    }

    /// <summary>
    /// Represents the system role of a user.
    /// </summary>
    [Obfuscation]
    public enum UserRole
    {
        /// <summary>
        /// None is the zero default for an unset UserRole.
        /// </summary>
        None = 0,
        Operator = 1,
        Administrator = 2,
    }
}
