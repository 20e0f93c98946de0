/*
 * Holds the bytes of one APDU to send together with a buffer size, built either from an
 * ApduCommand or from raw bytes. A null command is rejected in both cases.
 */
using System;

namespace Evsator.Commons.SmartCards {

    public class TransmitParameters {

        private readonly byte[] command;
        private readonly uint bufferSize;

        public TransmitParameters(ApduCommand command, uint bufferSize) {
            if (command == null) {
                throw new ArgumentNullException("command");
            }
            this.command = command.GetBytes();
            // bufferSize is not checked, so zero is accepted as it is.
            this.bufferSize = bufferSize;
        }

        public TransmitParameters(byte[] command, uint bufferSize) {
            if (command == null) {
                throw new ArgumentNullException("command");
            }
            // Keeps the caller's array itself, not a copy, so changing that array afterwards
            // changes Command.
            this.command = command;
            this.bufferSize = bufferSize;
        }

        public byte[] Command {
            get {
                return this.command;
            }
        }

        public uint BufferSize {
            get {
                return this.bufferSize;
            }
        }
    }
}
