using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// Identifies the accepted match types for a biometric verification 
	/// operation.
	/// </summary>
	[Serializable]
    public enum MatchTypes
    {
        /// <summary>
        /// A legacy biometric type, which uses the fingerprint format
        /// associated with Secugen.
        /// </summary>
        Identix,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        NEC,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        Innovatrics,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        MorphoTrak,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        SecuGen,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        AuthenTec,
        /// <summary>
        /// A new biometric format.
        /// </summary>
        Lumidigm
    }
}
