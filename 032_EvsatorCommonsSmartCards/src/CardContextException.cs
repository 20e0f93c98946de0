/*
 * Exception for failed context-level PC/SC calls, carrying the native return code when one is
 * known. CardContext throws it when establishing or cancelling a context fails.
 */
using System;
using Evsator.Commons.SmartCards.Interop;

namespace Evsator.Commons.SmartCards {

    public class CardContextException: ApplicationException {

        /// <summary>
        /// Stays at the enum's default value when a constructor without a code is used.
        /// </summary>
        private readonly SCardReturnCodes returnCode;

        public CardContextException() {
        }

        public CardContextException(SCardReturnCodes returnCode) {
            this.returnCode = returnCode;
        }

        public CardContextException(string message): base(message) {
        }

        public CardContextException(string message, SCardReturnCodes returnCode): base(message) {
            this.returnCode = returnCode;
        }

        public CardContextException(string message, Exception innerException): base(message, innerException) {
        }

        public CardContextException(string message, Exception innerException, SCardReturnCodes returnCode): base(message, innerException) {
            this.returnCode = returnCode;
        }

        public SCardReturnCodes ReturnCode {
            get {
                return this.returnCode;
            }
        }
    }
}
