using System;

namespace TorriBex.SmartCard
{
    /// <summary>
    /// The SmartCardException indicates that there is one or more general errors while the 
    /// framework is interacting directly with the card.
    /// </summary>
    public class SmartCardException : ApplicationException
    {

        public SmartCardException()
        { }

        public SmartCardException(string message, byte sw1, byte sw2)
            : base( string.Format( message + " SW1=0x{0:X} SW2=0x{1:X}", sw1, sw2 ) )
        {
            SW1 = sw1;
            SW2 = sw2;
        }

        public SmartCardException(string message, byte sw1, byte sw2, Exception inner)
            : base( string.Format( message + " SW1=0x{0:X} SW2=0x{1:X}", sw1, sw2 ), inner)
        {
            SW1 = sw1;
            SW2 = sw2;
        }

        public SmartCardException(string message)
            : base(message)
        { }

        public SmartCardException(string message, Exception inner)
            : base(message, inner)
        { }

        #region Properties
        /// <summary>
        /// Gets the SW1 status word.
        /// </summary>
        public Byte SW1
        {
            get;
            private set;
        }
        
        /// <summary>
        /// Gets the SW2 status word.
        /// </summary>
        public Byte SW2
        {
            get;
            private set;
        }
        #endregion
    }
}
