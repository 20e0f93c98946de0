/*
 * Exception for failed card-level operations. It has the same constructors as CardContextException
 * and an optional native return code.
 */
using System;
using Evsator.Commons.SmartCards.Interop;

#pragma warning disable

namespace Evsator.Commons.SmartCards {

    public class CardException: ApplicationException {

        /// <summary>
        /// Stays at the enum's default value when the chosen constructor takes no code.
        /// </summary>
        private readonly SCardReturnCodes returnCode;

        public CardException() {
        }

        public CardException(SCardReturnCodes returnCode) {
            this.returnCode = returnCode;
        }

        public CardException(string message): base(message) {
        }

        public CardException(string message, SCardReturnCodes returnCode): base(message) {
            this.returnCode = returnCode;
        }

        public CardException(string message, Exception innerException) : base(message, innerException) {
        }

        public CardException(string message, Exception innerException, SCardReturnCodes returnCode): base(message, innerException) {
            this.returnCode = returnCode;
        }

        public SCardReturnCodes ReturnCode {
            get {
                return this.returnCode;
            }
        }
    }
}
