using TorriBex.Properties;
using System;
using System.IO;
using System.IO.Ports;

namespace TorriBex.Net.RS485
{
    /// <summary>
    /// Provides extension methods for SerialPort, FileStream, etc. to make working with RS485 easier.
    /// </summary>
    public static class Rs485ControlCharsExtension
    {
        /// <summary>
        /// Writes a single byte value to a SerialPort.
        /// </summary>
        /// <param name="port">A SerialPort to write to.</param>
        /// <param name="value">Byte value to write.</param>
        /// <exception cref="System.ArgumentException">Thrown when port is null.</exception>
        public static void Write(this SerialPort port, byte value)
        {
            if (port == null)
            {
                throw new ArgumentException(Resource.PortNullException);
            }
            // SerialPort.Write only takes an array, so the byte is wrapped in a one-element array.
            byte[] b = new byte[1];
            b[0] = value;
            port.Write(b, 0, 1);
        }

        /// <summary>
        /// Writes a single RS485 control character to a SerialPort.
        /// </summary>
        /// <param name="port">A SerialPort to write to.</param>
        /// <param name="value">A control character to write</param>
        /// <exception cref="System.ArgumentException">Thrown when port is null.</exception>
        public static void Write(this SerialPort port, RS485ControlChars value)
        {
            // The null check is done by the byte overload called here.
            port.Write((byte)value);
        }

        /// <summary>
        /// Writes a single RS485 control character to a Stream.
        /// </summary>
        /// <param name="stream">A stream to write to.</param>
        /// <param name="value">A control character to write</param>
        /// <exception cref="System.ArgumentException">Thrown when stream is null.</exception>
        public static void WriteByte(this Stream stream, RS485ControlChars value)
        {
            if (stream == null)
            {
                throw new ArgumentException(Resource.StreamNullException);
            }
            stream.WriteByte((byte)value);
        }

        /// <summary>
        /// Checks whether the given value is an RS485 control character.
        /// </summary>
        public static Boolean IsRs485Control(this byte value)
        {
            // Any byte can be cast to the enum. Values matching none of the listed members,
            // including values the enum does not name, return false.
            switch ((RS485ControlChars)value)
            {
                case RS485ControlChars.STX:
                case RS485ControlChars.ETX:
                case RS485ControlChars.EOT:
                case RS485ControlChars.ENQ:
                case RS485ControlChars.ACK:
                case RS485ControlChars.DLE:
                case RS485ControlChars.NAK:
                    return true;
            }
            return false;
        }
    }
}
