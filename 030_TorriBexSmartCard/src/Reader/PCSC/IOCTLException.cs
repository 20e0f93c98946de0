/*
 * An ApplicationException that carries an IOCTLReader.ScardError code. The parameterless
 * constructor leaves ErrorCode at the enum default, and ToString puts the code on its own line
 * above the base exception text.
 */
using System;
using System.Security.Permissions;

namespace TorriBex.SmartCard.Reader.PCSC
{
    public class IOCTLException : ApplicationException
    {
        public IOCTLException()
            : base()
        { }

        public IOCTLException(string message, IOCTLReader.ScardError code)
            : base(message)
        {
            ErrorCode = code;
        }

        public IOCTLException(string message, IOCTLReader.ScardError code, Exception inner)
            : base(message, inner)
        {
            ErrorCode = code;
        }

        public IOCTLReader.ScardError ErrorCode { get; private set; }

        public override string ToString()
        {
            return "ScardError(" + ErrorCode + ")" + Environment.NewLine + base.ToString();
        }
    }
}
