/*
 * Exception for failing native return codes, carrying the code in ErrorCode. CheckIdxReturnCode
 * tests the code against IdxReturnCode.Mask and throws only when a masked bit is set, so a code
 * with no masked bits passes silently.
 */
using System;

namespace Evsator.Application.Framework.IdxCommon
{
    public class IdxException : ApplicationException
    {
        private IdxReturnCode errorCode;

        public IdxReturnCode ErrorCode
        {
            get { return errorCode; }
        }

        /// <summary>
        /// The parameterless, message-only and message-plus-inner constructors leave ErrorCode at
        /// the default value of IdxReturnCode.
        /// </summary>
        public IdxException()
        {
        }

        public IdxException(IdxReturnCode errorCode)
            : base("Identix error #" + (int)errorCode)
        {
            this.errorCode = errorCode;
        }

        /// <summary>
        /// Builds the same "error #" message text as the code-only constructor, with the code's
        /// number appended, then chains to the three-argument constructor.
        /// </summary>
        public IdxException(IdxReturnCode errorCode, Exception innerException)
            : this("Identix error #" + (int)errorCode, errorCode, innerException)
        {
        }

        public IdxException(string message, IdxReturnCode errorCode)
            : base(message)
        {
            this.errorCode = errorCode;
        }

        public IdxException(string message)
            : base(message)
        {
        }

        public IdxException(string message, IdxReturnCode errorCode, Exception innerException)
            : base(message, innerException)
        {
            this.errorCode = errorCode;
        }

        public IdxException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public static void CheckIdxReturnCode(IdxReturnCode errorCode)
        {
            if ((errorCode & IdxReturnCode.Mask) != 0) throw new IdxException(errorCode);
        }

        public static void CheckIdxReturnCode(string message, IdxReturnCode errorCode)
        {
            if ((errorCode & IdxReturnCode.Mask) != 0) throw new IdxException(message, errorCode);
        }
   }
}
