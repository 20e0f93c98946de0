using System;

namespace TorriBex.Wiegand
{
    /// <summary>
    /// Base type for the errors of this library.
    /// </summary>
    [Serializable]
    public class WiegandException : Exception
    {
        public WiegandException()
        {
        }

        public WiegandException(string message)
            : base(message)
        {
        }

        public WiegandException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }

    /// <summary>
    /// Thrown when the template length or a parity bit does not match the data.
    /// </summary>
    [Serializable]
    public class WiegandDecoderException : WiegandException
    {
        public WiegandDecoderException()
        {
        }

        public WiegandDecoderException(string message)
            : base(message)
        {
        }

        public WiegandDecoderException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
