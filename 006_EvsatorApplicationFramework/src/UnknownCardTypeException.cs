/*
 * An ApplicationException subtype whose only constructor sets no message.
 */
using System;

namespace Evsator.Application.Framework
{
    public class UnknownCardTypeException : ApplicationException 
    {
        public UnknownCardTypeException() : base()
        {
        }
    }
}
