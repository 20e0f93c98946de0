/*
 * An exception for the SE32xx reader that carries a reader error code byte and a 16-bit status
 * word along with the usual message. Constructors either take the caller's message as given or
 * build it from the code through MapMessage, and every constructor sets both ErrorCode and
 * StatusWord. ToString puts the code and status word in front of the base exception text.
 */
using System;

namespace TorriBex.SmartCard.Reader.HID
{
    public class SE32xxReaderException : ApplicationException
    {
        /// <summary>
        /// Chains to the four-argument constructor, so ErrorCode and StatusWord are both 0 and the
        /// message stays empty rather than taking the text MapMessage would give for code 0.
        /// </summary>
        public SE32xxReaderException()
            : this(string.Empty, 0, 0, null)
        {
        }

        /// <summary>
        /// The status word is 0 and there is no inner exception.
        /// </summary>
        public SE32xxReaderException(string message, byte code)
            : this(message, code, 0, null)
        {
        }

        public SE32xxReaderException(string message, byte code, ushort statusWord)
            : this(message, code, statusWord, null)
        {
        }

        /// <summary>
        /// All message-taking constructors end here; the message is used as passed and is not
        /// derived from the code.
        /// </summary>
        public SE32xxReaderException(string message, byte code, ushort statusWord, Exception inner)
            : base(message, inner)
        {
            ErrorCode = code;
            StatusWord = statusWord;
        }

        /// <summary>
        /// The message is looked up from the code, so a code with no case of its own gets the
        /// generic default text.
        /// </summary>
        public SE32xxReaderException(byte code, ushort statusWord)
            : base(MapMessage(code))
        {
            ErrorCode = code;
            StatusWord = statusWord;
        }

        public SE32xxReaderException(byte code, ushort statusWord, Exception inner)
            : base(MapMessage(code), inner)
        {
            ErrorCode = code;
            StatusWord = statusWord;
        }

        /// <summary>
        /// Maps a reader error code to a fixed name string through a switch. For example, code 16
        /// gives "erStoreFull", while a code with no case, such as 2, 7 or anything above 60, falls
        /// to the default branch.
        /// </summary>
        static string MapMessage(byte code)
        {
            string message = string.Empty;
            switch (code)
            {
                case (byte)0:
                    message = "erCommunicationError";
                    break;
                case (byte)1:
                    message = "erCardNotFound";
                    break;
                case (byte)3:
                    message = "erNotSupported";
                    break;
                case (byte)4:
                    message = "erTlvNotFound";
                    break;
                case (byte)5:
                    message = "erTlvMalformed";
                    break;
                case (byte)6:
                    message = "erIso7816Exception";
                    break;
                case (byte)8:
                    message = "erOutOfVolitileMemory";
                    break;
                case (byte)13:
                    message = "erOutOfPersistentMemory";
                    break;
                case (byte)16:
                    message = "erStoreFull";
                    break;
                case (byte)17:
                    message = "erInvalidStoreOperation";
                    break;
                case (byte)18:
                    message = "erStoreAccessLocked";
                    break;
                case (byte)21:
                    message = "erSnmpInvalidEngineId";
                    break;
                case (byte)22:
                    message = "erSnmpInvalidMessageSecurityFlag";
                    break;
                case (byte)23:
                    message = "erSnmpInvalidMessageVersion";
                    break;
                case (byte)24:
                    message = "erSnmpInsufficientBuffer";
                    break;
                case (byte)25:
                    message = "erSnmpInvalidMessageAuthentication";
                    break;
                case (byte)28:
                    message = "erSnmpInvalidUsername";
                    break;
                case (byte)29:
                    message = "erSnmpInvalidMessage";
                    break;
                case (byte)30:
                    message = "erSnmpInvalidSecurityModel";
                    break;
                case (byte)31:
                    message = "erApplicationException";
                    break;
                case (byte)34:
                    message = "erSIOError";
                    break;
                case (byte)60:
                    message = "erArtemisException";
                    break;
                default:
                    message = "Error";
                    break;
            }
            return message;
        }

        /// <summary>
        /// Set only by a constructor; the parameterless one leaves it at 0.
        /// </summary>
        public byte ErrorCode { get; private set; }

        public ushort StatusWord { get; private set; }

        /// <summary>
        /// Both numbers are concatenated in decimal. For example, code 4 and status word 0x6A82
        /// give "SE32xx (4, 27266) " followed by the base text.
        /// </summary>
        public override string ToString()
        {
            return "SE32xx (" + ErrorCode + ", " + StatusWord + ") " + base.ToString();
        }
    }
}
