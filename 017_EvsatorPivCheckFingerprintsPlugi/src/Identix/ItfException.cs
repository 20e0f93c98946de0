/*
 * An ApplicationException that carries the ItStatus returned by an itf32 call. CheckItStatus is
 * the gate the Itf32 wrappers use: for any status other than OK, it logs an error through log4net
 * and throws. Constructors that take no status leave ErrorCode at its default, OK.
 */
using System;
using log4net;

namespace Evsator.PivCheck.Fingerprints.Plugins.Identix
{
    public class ItfException : ApplicationException
    {
        private static readonly ILog log = LogManager.GetLogger( typeof( ItfException ) );

        private readonly ItStatus errorCode;

        /// <summary>
        /// Holds OK (zero) when the exception was built without a status.
        /// </summary>
        public ItStatus ErrorCode { get { return errorCode; } }

        public ItfException()
        {
        }

        /// <summary>
        /// The message is the numeric status, so status 11 gives a message ending in "error #11".
        /// </summary>
        public ItfException( ItStatus errorCode )
            : base( "Identix error #" + (int) errorCode )
        {
            this.errorCode = errorCode;
        }

        public ItfException( ItStatus errorCode, Exception innerException )
            : this( "Identix error #" + (int) errorCode, errorCode, innerException )
        {
        }

        public ItfException( string message, ItStatus errorCode ) : base( message )
        {
            this.errorCode = errorCode;
        }

        public ItfException( string message )
            : base( message )
        {
        }

        public ItfException( string message, ItStatus errorCode, Exception innerException ) : base( message, innerException )
        {
            this.errorCode = errorCode;
        }

        public ItfException( string message, Exception innerException )
            : base( message, innerException )
        {
        }

        /// <summary>
        /// Passes silently only for OK. Every other status, EmptyFrame included, is logged and
        /// thrown with the numeric-code message.
        /// </summary>
        public static void CheckItStatus( ItStatus errorCode )
        {
            if ( errorCode != ItStatus.OK )
            {
                log.ErrorFormat( "Throwing ItfException, error code: {0}", errorCode );
                throw new ItfException( errorCode );
            }
        }

        /// <summary>
        /// Same check as the overload above, but it keeps the caller's message so the error names
        /// the failed operation.
        /// </summary>
        public static void CheckItStatus( string message, ItStatus errorCode )
        {
            if ( errorCode != ItStatus.OK )
            {
                log.ErrorFormat( "Throwing ItfException, message: {0}, error code: {1}", message, errorCode );
                throw new ItfException( message, errorCode );
            }
        }
    }
}
