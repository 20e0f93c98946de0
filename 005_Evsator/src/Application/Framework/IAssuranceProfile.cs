using System;
using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Kept out of renaming together with all its members so serialized profiles and reflection
    /// still find them by name.
    /// </summary>
    [Obfuscation(StripAfterObfuscation = false, Exclude = false, ApplyToMembers = true)]
    public interface IAssuranceProfile : ICloneable, IEquatable<IAssuranceProfile>
    {
        /// <summary>
        /// Returns the number of checks that this profile has.
        /// </summary>
        Int32 FactorCount { get; }

        /// <summary>
        /// Determines whether a PKI authentication check is performed within the profile.
        /// </summary>
        bool IsPkiEnabled { get; }

        /// <summary>
        /// Returns the integer ID of the profile.
        /// </summary>
        int ID { get; set; }

        /// <summary>
        /// Specifies whether this profile can be modified.
        /// </summary>
        bool IsReadonly { get; set; }
       
        /// <summary>
        /// Represents a display name for the assurance profile.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Specifies whether the profile should perform fingerprint template matching.
        /// </summary>
        bool PerformFingerprintMatch { get; set; }

        /// <summary>
        /// Specifies whether the profile should perform PKI authentication.
        /// </summary>
        bool PerformPkiAuth { get; set; }

        /// <summary>
        /// Specifies whether the profile should perform PKI cardholder authentication (CAK).
        /// </summary>
        bool PerformPkiCak { get; set; }

        /// <summary>
        /// Specifies whether the profile should perform secure messaging authentication.
        /// </summary>
        bool PerformSecureMessagingAuth { get; set; }

        /// <summary>
        /// Specifies whether the profile should perform a CCL check.
        /// </summary>
        bool PerformCCLCheck { get; set; }

        /// <summary>
        /// Specifies whether the profile should pin to PACS credentials.
        /// </summary>
        bool PinToPacs { get; set; }

        /// <summary>
        /// Specifies whether the profile should check the card against the registered database.
        /// </summary>
        bool RequireRegisteredCard { get; set; }

        /// <summary>
        /// Specifies whether the profile requires that the card is TWIC as part of the authentication attempt.
        /// </summary>
        bool RequireTwic { get; set; }

        /// <summary>
        /// Specifies whether secure messaging will be used as a secondary authenticator if PKI fails.
        /// </summary>
        bool UseSecureMessagingCAKFallback { get; set; }

        /// <summary>
        /// Specifies whether the authentication certificate of the card should be validated with PKI.
        /// </summary>
        bool ValidateCardAuthCert { get; set; }

        /// <summary>
        /// Specifies whether the CHUID signature should be validated in this profile.
        /// </summary>
        bool ValidateChuidSigCert { get; set; }

        /// <summary>
        /// Specifies whether the fingerprint template signature should be validated.
        /// </summary>
        bool ValidateFingerprintTemplateSigCert { get; set; }

        /// <summary>
        /// Specifies whether the PIV authentication certificate should be validated.
        /// </summary>
        bool ValidatePivAuthCert { get; set; }

        /// <summary>
        /// Specifies whether the secure messaging signature should be validated.
        /// </summary>
        bool ValidateSecureMessagingSigCert { get; set; }

        /// <summary>
        /// Determines whether the CHUID will be announced in a match final.
        /// </summary>
        bool VerifyChuid { get; set; }

        /// <summary>
        /// Determines whether the fingerprint template will be announced in a match final.
        /// </summary>
        bool VerifyFingerprintTemplate { get; set; }

        /// <summary>
        /// Design time configuration: run-time always uses SystemPolicy.
        /// </summary>
        bool VerifyPin { get; set; }

        /// <summary>
        /// Represents whether the profile is visible in the UI.
        /// </summary>
        bool Visible { get; set; }

        /// <summary>
        /// Returns whether this profile is supported by PAM
        /// </summary>
        bool IsSupportedByPamReaderModel(PamReaderModel model);
    }
}
