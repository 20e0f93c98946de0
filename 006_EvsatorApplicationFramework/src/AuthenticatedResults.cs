namespace Evsator.Application.Framework {
    public enum AuthenticatedResults {
        /// <summary>
        /// User and Machine credentials failed authentication.
        /// </summary>
        NotAuthenticated,
        /// <summary>
        /// User and Machine credentials pass authentication.
        /// </summary>
        Authenticated,
    }
}
