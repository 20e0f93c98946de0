/*
 * Carries an MCardError code with the message, and ToString appends it, so the text ends with
 * something like " code MCARD_E_INTERNAL_ERROR".
 */
using System;

namespace TorriBex.SmartCard.Reader.SCM
{
    public class SCMException : ApplicationException
    {
        public SCMException()
        { }

        public SCMException(string message, SCMContactReader.MCardError code)
            : base(message)
        {
            ErrorCode = code;
        }

        public SCMException(string message, SCMContactReader.MCardError code, Exception inner)
            : base(message, inner)
        {
            ErrorCode = code;
        }

        /// <summary>
        /// Stays MCARD_S_SUCCESS, the enum default, when the parameterless constructor is used.
        /// </summary>
        public SCMContactReader.MCardError ErrorCode
        {
            get;
            private set;
        }

        public override string ToString()
        {
            return base.ToString() + String.Format(" code {0}", ErrorCode);
        }
    }
}
