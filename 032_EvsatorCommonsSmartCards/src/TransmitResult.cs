/*
 * Pairs the ApduResponse from a transmit with a buffer size. The response must not be null, while
 * the size is kept without checks.
 */
using System;

#pragma warning disable

namespace Evsator.Commons.SmartCards {

    public class TransmitResult {

        private readonly uint bufferSize;
        /// <summary>
        /// Never null, because the only constructor rejects a null response.
        /// </summary>
        private readonly ApduResponse response;

        public TransmitResult(ApduResponse response, uint bufferSize) {
            if (response == null) {
                throw new ArgumentNullException("response");
            }
            this.response = response;
            this.bufferSize = bufferSize;
        }

        public ApduResponse Response {
            get {
                return this.response;
            }
        }

        public uint BufferSize {
            get {
                return this.bufferSize;
            }
        }
    }
}
