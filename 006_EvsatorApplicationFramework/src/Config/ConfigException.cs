/*
 * Derives from ApplicationException and passes the empty, message, and
 * message-plus-inner-exception constructors unchanged to the base class.
 */
using System;

namespace Evsator.Application.Framework.Config
{
    public class ConfigException : ApplicationException
    {
        public ConfigException()
            : base()
        {
        }

        public ConfigException(String message)
            : base(message)
        {
        }

        public ConfigException(String message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
