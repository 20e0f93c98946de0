namespace Evsator.Application.Framework {
    public enum BiometricResults {
        /// <summary>
        /// Did not execute the test and so its undefined.
        /// </summary>
        NotConfigured,
        /// <summary>
        /// Biometrics (fingerprint/etc) matched to credential.
        /// </summary>
        Match,
        /// <summary>
        /// Biometrics (fingerprint/etc) did not match the credential.
        /// </summary>
        NoMatch,
        /// <summary>
        /// Got an error while trying to perfrom the biometric comparison.
        /// </summary>
        Error,
        /// <summary>
        /// The card holds no fingerprint to compare with.
        /// </summary>
        NoSample,
    }
}
