namespace Evsator.Application.Framework
{
    public enum ChuidResults
    {
        /// <summary>
        /// Card ok but not checked.
        /// </summary>
        Ok,

        /// <summary>
        /// Got an error while trying to check the CHUID.
        /// </summary>
        Error,

        /// <summary>
        /// Card not checked.
        /// </summary>
        NotChecked,

        /// <summary>
        /// PIV card failed CHUID signature.
        /// </summary>
        Invalid,

        /// <summary>
        /// The CHUID passed its check (the smart-card library's spelling of Ok).
        /// </summary>
        None = Ok,

        /// <summary>
        /// The CHUID signature failed (the smart-card library's spelling of Invalid).
        /// </summary>
        BadSignature = Invalid,
    }
}
