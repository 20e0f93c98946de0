using System;

namespace TorriBex.Net.RS485
{
    /// <summary>
    /// Represents an RS485 error.
    /// </summary>
    [Serializable]
    public class RS485Exception : Exception
    {
        /// <summary>
        /// Initializes a new instance of the RS485Exception class.
        /// </summary>
        public RS485Exception() { }
        /// <summary>
        /// Initializes a new instance of the RS485Exception class with a specified error message.
        /// </summary>
        /// <param name="message">A message that describes the error.</param>
        public RS485Exception(string message) : base(message) { }
        /// <summary>
        /// Initializes a new instance of the RS485Exception class with a specified error message
        /// and a reference to the inner exception that is the cause of this exception.
        /// </summary>
        /// <param name="message">A message that describes the error.</param>
        /// <param name="inner">The exception that is the cause of the current exception, or a null reference if no inner exception is specified.</param>
        public RS485Exception(string message, Exception inner) : base(message, inner) { }
    }
}
