/*
 * An ApplicationException that carries a PCSCReader.ScardError code. The parameterless constructor
 * leaves ErrorCode at the enum default, and ToString puts the code on its own line above the base
 * exception text.
 */
using System;
using System.Security.Permissions;

namespace TorriBex.SmartCard.Reader.PCSC
{
    public class PCSCException : ApplicationException
    {
        public PCSCException()
            : base()
        { }

        public PCSCException(string message, PCSCReader.ScardError code)
            : base(message)
        {
            ErrorCode = code;
        }

        public PCSCException(string message, PCSCReader.ScardError code, Exception inner)
            : base(message, inner)
        {
            ErrorCode = code;
        }

        public PCSCReader.ScardError ErrorCode { get; private set; }

        public override string ToString()
        {
            return "ScardError(" + ErrorCode + ")" + Environment.NewLine + base.ToString();
        }
    }
}
